' Edits lines of a sales allestimento and manages the notes attached to those lines.
' ModificaQuantitaRigaAllestimentoNoOrd does the following within the caller's transaction: it
' reprices the line, computes its weight, rewrites the row, clears its packaging components, swaps
' the old in-allestimento stock for the new quantity and optionally updates the header. The
' description and note functions come in overload pairs. The outer overload opens its own
' connection and, for writes, a transaction, then calls the overload that takes connection and
' transaction; it commits on success or rolls back on failure. Note storage goes through
' FunzioniCommenti on table dt_allven_rows_note. Errors are logged with Utility.LogRecord and
' returned as False or Nothing instead of being rethrown, so every caller must check the result.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan.TelnoVan.LoadlistType
Imports TelnoVan.TelnoVan.MatchType
Imports OfficeOpenXml
Imports OfficeOpenXml.Table
Imports <xmlns:ns="APPACCI_3">
Imports PWKernel.FunzioniCommenti
Imports PWKernel.FunzioniImportPwTabelle
Imports PWKernel.FunzioniLische
Imports PWKernel.FunzioniMagazzino
Imports PWKernel.FunzioniOfferte
Imports PWKernel.FunzioniOrdini
Imports PWKernel.FunzioniProdotti
Imports PWKernel.UpdateListino
Imports PWKernel.FunzioniDDT

Imports TelnoVan.GlobalVariables

Partial Public Class FunzioniAllestimentiVendita

    ''' <summary>
    ''' Works entirely inside the caller's DBdata/DBdataTran and never commits or rolls back. If it
    ''' returns False after a partial update, the caller must roll back. Quantita drives stock and,
    ''' when weight comes from the product sheet, the weight. QuantitaVendita drives both line
    ''' values and, for weight units of sale, the weight. ScontoNc is only stored and takes no part
    ''' in the price calculation below.
    ''' </summary>
    Public Function ModificaQuantitaRigaAllestimentoNoOrd(ByRef DBdata As OdbcConnection,
                                               ByRef DBdataTran As OdbcTransaction,
                                               ByVal ChiaveRigaAllestimento As Integer,
                                               ByVal Quantita As Decimal,
                                               ByVal Prezzo As Decimal,
                                               ByVal Sconto1 As Decimal,
                                               ByVal Sconto2 As Decimal,
                                               ByVal Sconto3 As Decimal,
                                               ByVal Sconto4 As Decimal,
                                               ByVal Sconto5 As Decimal,
                                               ByVal Sconto6 As Decimal,
                                               ByVal Sconto7 As Decimal,
                                               ByVal Sconto8 As Decimal,
                                               ByVal Sconto9 As Decimal,
                                               ByVal ScontoNc As Decimal,
                                               ByVal TipoConfezione As TipoConfezione,
                                               ByVal AggiornaTestataAllestimento As Boolean,
                                               ByVal aggFlagStampato As Boolean,
                                               ByVal QuantitaVendita As Decimal) As Boolean

        Dim DBAzienda As New OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            'Recupero la riga dell'allestimento
            Dim FunzioniListino As New FunzioniListini(Login)
            ' The row is read through the caller's transaction so it sees that transaction's
            ' earlier changes. A Chiave of 0 or less means the row was not found. The stored
            ' RigaAllestimento.Quantita is the old quantity, used later to reverse stock and to
            ' detect a quantity change.
            Dim RigaAllestimento As RigaAllestimento = RecuperaRigaAllestimentoVendita(DBdata, DBdataTran, ChiaveRigaAllestimento, False, ModalitaRestituzioneNota.Html)
            If RigaAllestimento.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaAllestimentoVendita")
            End If
            'Recupero la testata dell'allestimento
            Dim TestataAllestimento As TestataAllestimentoVendita = RecuperaTestataAllestimentoVendita(DBdata, DBdataTran, RigaAllestimento.ChiaveAllestimento)
            ' The header is needed for its key, which CambioValuta receives when the row currency
            ' differs from the company currency.
            If TestataAllestimento.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataAllestimentoVendita " & RigaAllestimento.ChiaveAllestimento)
            End If

            'Calcolo il prezzo scontato unitario
            Dim PrezzoScontatoUnitario As Decimal = FunzioniListino.CalcolaPrezzoScontatoListino(Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9)

            ' Gift rows get a zero unit price, so both VATOT and VATOTVA become 0, while the
            ' passed Prezzo and discounts are still saved unchanged.
            If RigaAllestimento.Omaggio Then
                PrezzoScontatoUnitario = 0
            End If

            'Uso la quantità in KG per calcolare il peso totale della riga.
            'Uso la quantità in unità di misura di vendita per calcolare il valore totale della riga.

            'Se valuta del documento <> dalla valuta dell'azienda, cambio valuta 
            Dim Cambio As Decimal = Decimal.One
            ' When the row currency equals the company currency no conversion happens, so the
            ' currency value equals the company value and Cambio stays 1.
            Dim PrezzoScontatoUnitarioVal As Decimal = PrezzoScontatoUnitario
            If Login.ValutaAzienda <> RigaAllestimento.Valuta Then
                PrezzoScontatoUnitarioVal = Utility.CambioValuta(DBdata, DBdataTran, Login.ValutaAzienda, RigaAllestimento.Valuta, TestataAllestimento.Chiave, PrezzoScontatoUnitario, Cambio)
            End If

            'Calcolo il valore totale scontato della riga
            Dim ValoreTotaleScontato As Decimal = Math.Round(PrezzoScontatoUnitario * QuantitaVendita, 2, MidpointRounding.AwayFromZero)

            'Calcolo il valore totale scontato in valuta
            Dim ValoreTotaleScontatoValuta As Decimal = Math.Round(PrezzoScontatoUnitarioVal * QuantitaVendita, 2, MidpointRounding.AwayFromZero)

            'Calcolo il peso totale della riga
            Dim PesoTotale As Decimal = 0
            Dim FunzioniProdotto As New FunzioniProdotti(Login)

            ' Weight is computed only for Normale rows. Every other row type keeps PesoTotale at 0
            ' and is written with PESO=0.
            If RigaAllestimento.TipoRiga = TipoRigaCicloAttivo.Normale Then
                'Se la UM di vendita e' un'unita' di peso, prendo il peso dalla quantita' di vendita
                If (Utility.GetCodeValue(Login.DBAziendaString, "an_unitmisurapeso", RigaAllestimento.UMVendita, "CODICE", "CODICE", True, Nothing, "") & "").trim <> "" Then

                    'Recupero il peso della riga in funzione della quantità di vendita e della UM di vendita
                    '1. Converto la quantità da UM di vendita a UM di magazzino (es. da PZ  a CF)
                    '2. Riconverto la quantità da UM di magazzino (es. CF) a UM di PESO (es. KG)
                    Dim MYPeso = Utility.ConversionePesoProdotti(DBdata, DBdataTran, RigaAllestimento.UMVendita, QuantitaVendita)
                    ' -1 is the failure value of ConversionePesoProdotti and aborts the whole
                    ' update.
                    If MYPeso = -1 Then
                        Throw New Exception("er_ ConversionePesoProdotti")
                    Else
                        ' For weight units of sale the converted QuantitaVendita is the total
                        ' weight directly, so Quantita plays no part here.
                        PesoTotale = MYPeso
                    End If
                Else
                    'Altrimenti prendo il peso dalla scheda prodotto
                    Dim Prodotto As Prodotto = FunzioniProdotto.PrelevaProdotto(DBdata, DBdataTran, RigaAllestimento.Prodotto, False, False)
                    ' An empty product code means PrelevaProdotto found no product for the row.
                    If (Prodotto.Codice & "").Trim = "" Then
                        Throw New Exception("er_PrelevaProdotto_" & RigaAllestimento.Prodotto)
                    End If

                    Dim myPeso = Utility.ConversionePesoProdotti(DBdata, DBdataTran, Prodotto.UnitaMisuraPeso, Prodotto.Peso)
                    If myPeso = -1 Then
                        Throw New Exception("er_ ConversionePesoProdotti")
                    Else
                        ' Here the product's unit weight is converted once and multiplied by
                        ' Quantita, not QuantitaVendita. For example, a converted unit weight of
                        ' 0.5 and Quantita 4 give PesoTotale 2.
                        PesoTotale = Quantita * myPeso
                    End If

                End If
            End If


            'AGGIORNO LA RIGA ALLESTIMENTO
            Dim strSQLrow As String = "UPDATE dt_allven_rows"
            ' Only PWUTENTE and PWPROGRAMMA are bound parameters. ODBC placeholders are
            ' positional, so the AddWithValue calls below must stay in the same order as these two
            ' question marks.
            strSQLrow &= " SET PWDATA=CURRENT_TIMESTAMP,"
            strSQLrow &= " PWUTENTE=?,"
            strSQLrow &= " PWPROGRAMMA=?,"
            ' Numbers are inlined as text, rounded to six decimals. Decimal.ToString follows the
            ' current culture, so a comma separator is swapped for a dot to keep SQL syntax valid:
            ' 1,5 becomes 1.5.
            strSQLrow &= " QUANTITA=" & Math.Round(Quantita, 6).ToString().Replace(",", ".") & ","
            strSQLrow &= " QTAVEN=" & Math.Round(QuantitaVendita, 6).ToString().Replace(",", ".") & ","
            strSQLrow &= " PESO=" & Math.Round(PesoTotale, 6).ToString().Replace(",", ".") & ","
            strSQLrow &= " PREZZO=" & Math.Round(Prezzo, 6).ToString().Replace(",", ".") & ","
            strSQLrow &= " SCONTO1=" & Math.Round(Sconto1, 6).ToString().Replace(",", ".") & ","
            strSQLrow &= " SCONTO2=" & Math.Round(Sconto2, 6).ToString().Replace(",", ".") & ","
            strSQLrow &= " SCONTO3=" & Math.Round(Sconto3, 6).ToString().Replace(",", ".") & ","
            strSQLrow &= " SCONTO4=" & Math.Round(Sconto4, 6).ToString().Replace(",", ".") & ","
            strSQLrow &= " SCONTO5=" & Math.Round(Sconto5, 6).ToString().Replace(",", ".") & ","
            strSQLrow &= " SCONTO6=" & Math.Round(Sconto6, 6).ToString().Replace(",", ".") & ","
            strSQLrow &= " SCONTO7=" & Math.Round(Sconto7, 6).ToString().Replace(",", ".") & ","
            strSQLrow &= " SCONTO8=" & Math.Round(Sconto8, 6).ToString().Replace(",", ".") & ","
            strSQLrow &= " SCONTO9=" & Math.Round(Sconto9, 6).ToString().Replace(",", ".") & ","
            strSQLrow &= " SCONTONC=" & Math.Round(ScontoNc, 6).ToString().Replace(",", ".") & ","
            strSQLrow &= " VATOT=" & Math.Round(ValoreTotaleScontato, 6).ToString().Replace(",", ".") & ","
            strSQLrow &= " VATOTVA=" & Math.Round(ValoreTotaleScontatoValuta, 6).ToString().Replace(",", ".") & ","
            ' The enum value is concatenated as its numeric value. This is the last SET column,
            ' hence no trailing comma before WHERE.
            strSQLrow &= " TIPOCONFEZIONE=" & TipoConfezione
            strSQLrow &= " WHERE CHIAVE=" & RigaAllestimento.Chiave
            Dim cmdmySQLRow As New OdbcCommand(strSQLrow, DBdata, DBdataTran)
            cmdmySQLRow.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            cmdmySQLRow.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' Exactly one row must change. A count of 0 (row gone) or more than 1 aborts with an
            ' exception.
            If cmdmySQLRow.ExecuteNonQuery() <> 1 Then
                Throw New Exception("er_dt_allestimentirighe")
            End If

            ' Fixed at True, so the packaging cleanup below always runs.
            Dim RimuoviImballiResidui As Boolean = True
            Dim RicalcolaImballiRiga As Boolean = False

            If RimuoviImballiResidui Then
                'Rimuovo eventuali componenti imballo residue (da una precedente scelta zero imballi), prima di procedere con eventuali altre configurazioni
                Dim lstImballi As ArrayList = RecuperaImballiRigaAllestimento(DBdata, DBdataTran, RigaAllestimento.Chiave)
                For Each myImballo As ImballoRigaAllestimento In lstImballi
                    If Not EliminaComponenteImballoRigaAllestimento(DBdata, DBdataTran, myImballo.Chiave) Then
                        Throw New Exception("er_EliminaComponenteImballoRigaAllestimento")
                    End If
                Next

                ' The packaging group is recalculated after the deletions so it reflects the now
                ' empty component set.
                If Not RicalcolaGruppoImballiRigaAllestimento(DBdata, DBdataTran, RigaAllestimento.Chiave, True, False) Then
                    Throw New Exception("er_RicalcolaGruppoImballiRigaAllestimento")
                End If
            End If

            'AGGIORNO LE GIACENZE DELL'ALLESTIMENTO
            If RigaAllestimento.TipoRiga = TipoRigaCicloAttivo.Normale Then
                'aggiorno di nuovo (una sottrazione e un'addizione con quantita del parametro quantita) la giacenza fisica del prodotto (la prima volta quella riga non ha alterato la giacenza in quanto la quantita e' identica a quella memorizzata, in questo modo tengo conto della maggiore o minore quantita aggiuntiva)

                Dim FunzioniMagazzino As New FunzioniMagazzino(Login)
                'Storno la vecchia giacenza 
                If Not FunzioniMagazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, RigaAllestimento.Magazzino, RigaAllestimento.Prodotto, -RigaAllestimento.Quantita, TipologiaGiacenza.InAllestimento, False, 0) Then
                    ' The two stock calls net the difference between old and new quantity in the
                    ' in-allestimento stock of the row's Magazzino and Prodotto. Old 10 and new 12
                    ' give -10 then +12, a net +2. Reaching this throw means reversing the old
                    ' quantity failed.
                    Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If
                'Aggiungo la nuova giacenza
                If Not FunzioniMagazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, RigaAllestimento.Magazzino, RigaAllestimento.Prodotto, Quantita, TipologiaGiacenza.InAllestimento, False, 0) Then
                    ' Failing here leaves the reversal above already applied in the caller's
                    ' transaction, which is why the caller must roll back on False.
                    Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If
            End If

            'Aggiorno la testata dell'allestimento 
            If AggiornaTestataAllestimento Then
                ' The last argument is True only when the quantity actually changed: stored 10
                ' against new 10 passes False, 10 against 12 passes True.
                If Not AggiornaTestataAllestimentoVendita(DBdata, DBdataTran, RigaAllestimento.ChiaveAllestimento, aggFlagStampato, True, RigaAllestimento.Quantita <> Quantita) Then
                    Throw New Exception("er_AggiornaTestataAllestimentoVendita")
                End If
            End If

            'Tutto tornato
            DBAzienda.Close()
            ' True only means every step succeeded. Nothing is committed here; the commit belongs
            ' to the caller.
            Return True

        Catch ex As Exception
            ' The exception is logged with the current user and swallowed, and the caller only
            ' sees False.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection when an exception skipped the Close in the Try block.
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try


    End Function

    ''' <summary>
    ''' Modifica la descrizione della riga allestimento e aggiorna lo stato della testata
    ''' </summary>
    ''' <param name="ChiaveRigaAllestimento">Chiave riga allestimento</param>
    ''' <param name="DescProdotto">Descrizione prodotto da salvare</param>
    Public Function ModificaDescrizioneRigaAllestimento(ByVal ChiaveRigaAllestimento As Integer, ByVal DescProdotto As String, ByVal AggiornaTestataAllestimento As Boolean, ByVal aggFlagStampato As Boolean) As Boolean

        ' Wrapper that owns its connection and transaction, so the description change and the
        ' optional header update are committed together or rolled back together.
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            ' The transaction begins only after Open succeeds. If Open fails, DBAziendaTran stays
            ' Nothing and the Catch skips the rollback.
            DBAziendaTran = DBAzienda.BeginTransaction

            'Modifico la descrizione della riga dell'allestimento
            If Not ModificaDescrizioneRigaAllestimento(DBAzienda, DBAziendaTran, ChiaveRigaAllestimento, DescProdotto, AggiornaTestataAllestimento, aggFlagStampato) Then
                ' The inner overload logs and returns False instead of throwing. This throw turns
                ' that result into a rollback here, so the same failure is logged twice.
                Throw New Exception("er_ModificaDescrizioneRigaAllestimento_" & ChiaveRigaAllestimento)
            End If

            'Tutto tornato
            DBAziendaTran.Commit()
            ' Close runs after Commit. The Finally block only closes if an exception interrupted
            ' this path.
            DBAzienda.Close()
            Return True

        Catch ex As Exception
            ' The check covers failures before BeginTransaction, where there is nothing to roll
            ' back.
            If DBAziendaTran IsNot Nothing Then
                DBAziendaTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try


    End Function

    ''' <summary>
    ''' Modifica la descrizione della riga allestimento e aggiorna lo stato della testata
    ''' </summary>
    ''' <param name="ChiaveRigaAllestimento">Chiave riga allestimento</param>
    ''' <param name="DescProdotto">Descrizione prodotto da salvare</param>
    Public Function ModificaDescrizioneRigaAllestimento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaAllestimento As Integer, ByVal DescProdotto As String, ByVal AggiornaTestataAllestimento As Boolean, ByVal aggFlagStampato As Boolean) As Boolean

        ' Runs inside the caller's transaction without committing. The row is read first to
        ' confirm it exists and to obtain ChiaveAllestimento for the header update.
        Try
            'Recupero le informazioni della riga allestimento
            Dim RigaAllestimento As RigaAllestimento = RecuperaRigaAllestimentoVendita(DBdata, DBdataTran, ChiaveRigaAllestimento, False, ModalitaRestituzioneNota.Html)
            If RigaAllestimento.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaAllestimentoVendita_" & ChiaveRigaAllestimento)
            End If

            'AGGIORNO LA RIGA ALLESTIMENTO
            Dim strSQLrow As String = "UPDATE dt_allven_rows"
            strSQLrow &= " SET PWDATA=CURRENT_TIMESTAMP,"
            strSQLrow &= " PWUTENTE=?,"
            strSQLrow &= " PWPROGRAMMA=?,"
            ' The description is passed through Utility.ValidateString with MatchType.StringaSQL
            ' and placed between single quotes as a literal, unlike the two audit values, which
            ' are bound parameters.
            strSQLrow &= " DESCRIZIONEARTICOLO='" & Utility.ValidateString(DescProdotto, MatchType.StringaSQL) & "'"
            strSQLrow &= " WHERE CHIAVE=" & RigaAllestimento.Chiave
            Dim cmdmySQLRow As New OdbcCommand(strSQLrow, DBdata, DBdataTran)
            cmdmySQLRow.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            cmdmySQLRow.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' Exactly one updated row is required, otherwise the edit fails.
            If cmdmySQLRow.ExecuteNonQuery() <> 1 Then
                Throw New Exception("er_ModificaDescrizioneRigaAllestimento_" & RigaAllestimento.Chiave)
            End If

            'Aggiorno la testata dell'allestimento 
            If AggiornaTestataAllestimento Then
                ' Passes False, False to the header update, whereas the quantity edit passes True
                ' and a quantity-changed flag, because a description edit alters neither quantity
                ' nor values.
                If Not AggiornaTestataAllestimentoVendita(DBdata, DBdataTran, RigaAllestimento.ChiaveAllestimento, aggFlagStampato, False, False) Then
                    Throw New Exception("er_AggiornaTestataAllestimentoVendita_" & RigaAllestimento.ChiaveAllestimento)
                End If
            End If

            'Tutto tornato
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Preleva le note di una riga allestimento
    ''' </summary>
    ''' <param name="ChiaveRiga">Riga dell'allestimento</param>
    Public Function PrelevaNoteRigaAllestimento(ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As ModalitaRestituzioneNota) As ArrayList

        ' Read-only wrapper: it opens a connection but no transaction and passes Nothing as the
        ' transaction to the full overload.
        Dim DBAzienda As New OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            'Restituisco le note
            Dim lstNote As ArrayList = PrelevaNoteRigaAllestimento(DBAzienda, Nothing, ChiaveRiga, ModalitaRestituzione)

            'Tutto tornato
            DBAzienda.Close()
            ' Returns the note list built by the full overload. Nothing, returned from the Catch,
            ' signals an error.
            Return lstNote

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try

    End Function

    ''' <summary>
    ''' Preleva le note di una riga allestimento
    ''' </summary>
    ''' <param name="ChiaveRiga">Riga dell'allestimento</param>
    Public Function PrelevaNoteRigaAllestimento(ByRef DBdata As OdbcConnection, ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As ModalitaRestituzioneNota) As ArrayList

        Try

            ' Uses the caller's open connection outside any transaction by passing Nothing as the
            ' transaction.
            Return PrelevaNoteRigaAllestimento(DBdata, Nothing, ChiaveRiga, ModalitaRestituzione)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Preleva le note di una riga allestimento
    ''' </summary>
    ''' <param name="ChiaveRiga">Riga dell'allestimento</param>
    Public Function PrelevaNoteRigaAllestimento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As ModalitaRestituzioneNota) As ArrayList

        Try
            ' The empty list is replaced by the result of PrelevaNote, so the returned list is
            ' whatever FunzioniCommenti produces.
            Dim lstNote As New ArrayList

            'Leggo le note
            Dim cmmProgetto As New FunzioniCommenti(Login)
            Dim CondizioneWhere As New Collections.Specialized.StringCollection
            Dim CampiWhere As New Collections.Specialized.StringCollection
            ' Notes are selected by row key. The same five column names listed here are written by
            ' InserisciNotaRigaAllestimento and read back by RecuperaNotaRigaAllestimento.
            CondizioneWhere.Add("CHIAVERIGA=" & ChiaveRiga)
            CampiWhere.Add("CHIAVEALLESTIMENTO")
            CampiWhere.Add("TIPONOTA")
            CampiWhere.Add("RIPORTASUALLESTIMENTO")
            CampiWhere.Add("RIPORTASUDDT")
            CampiWhere.Add("RIPORTASUFATTURA")
            ' The table name, the row filter and the column list are all that distinguish these
            ' notes from those of other documents handled by FunzioniCommenti.
            lstNote = cmmProgetto.PrelevaNote(DBdata, DBdataTran, "dt_allven_rows_note", ModalitaRestituzione, CondizioneWhere, CampiWhere, True, "", "TIPONOTA,CHIAVE")
            'Tutto tornato
            Return lstNote

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Restituisce una nota di riga dell'allestimento
    ''' </summary>
    Public Function RecuperaNotaRigaAllestimento(ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As ModalitaRestituzioneNota = ModalitaRestituzioneNota.Html) As Nota

        ' Opens its own connection without a transaction, and closes it in the Finally block if
        ' the read throws.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim myNotaArray As Nota = RecuperaNotaRigaAllestimento(DBdata, Nothing, ChiaveNota, ModalitaRestituzione)
            DBdata.Close()
            Return myNotaArray
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Restituisce una nota di riga dell'allestimento
    ''' </summary>
    Public Function RecuperaNotaRigaAllestimento(ByRef DBdata As OdbcConnection, ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As ModalitaRestituzioneNota = ModalitaRestituzioneNota.Html) As Nota

        Try
            ' Passes Nothing as the transaction, so the read runs on the caller's connection
            ' outside any transaction.
            Return RecuperaNotaRigaAllestimento(DBdata, Nothing, ChiaveNota, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Restituisce una nota di riga dell'allestimento
    ''' </summary>
    Public Function RecuperaNotaRigaAllestimento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As ModalitaRestituzioneNota = ModalitaRestituzioneNota.Html) As Nota

        Try
            'Leggo la nota
            Dim cmmProgetto As New FunzioniCommenti(Login)
            Dim CondizioneWhere As New Collections.Specialized.StringCollection
            Dim CampiWhere As New Collections.Specialized.StringCollection
            ' A single note is selected by its own CHIAVE in the same table, with the same extra
            ' columns the list read uses.
            CondizioneWhere.Add("CHIAVE=" & ChiaveNota)
            CampiWhere.Add("CHIAVEALLESTIMENTO")
            CampiWhere.Add("TIPONOTA")
            CampiWhere.Add("RIPORTASUALLESTIMENTO")
            CampiWhere.Add("RIPORTASUDDT")
            CampiWhere.Add("RIPORTASUFATTURA")

            ' The single Nota is returned as built by PrelevaNota, or Nothing from the Catch on
            ' error.
            Dim myNotaArray As Nota = cmmProgetto.PrelevaNota(DBdata, DBdataTran, "dt_allven_rows_note", ModalitaRestituzione, CondizioneWhere, CampiWhere, True, Nothing)
            Return myNotaArray
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Inserisce una nota di riga dell'allestimento
    ''' </summary>
    Public Function InserisciNotaRigaAllestimento(ByVal ChiaveRiga As Integer, ByVal ChiaveAllestimento As Integer, ByVal Nota As String, ByVal TipoNota As TipoNota, ByVal RiportaSuAllestimento As Boolean, ByVal RiportaSuDDT As Boolean, ByVal RiportaSuFattura As Boolean) As Boolean

        ' Wrapper that commits the note insert and the printed-flag reset in one transaction, or
        ' rolls both back.
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction()

            ' The full overload reports failure as False rather than by throwing, so this check is
            ' what triggers the rollback.
            If Not InserisciNotaRigaAllestimento(DBAzienda, DBAziendaTran, ChiaveRiga, ChiaveAllestimento, Nota, TipoNota, RiportaSuAllestimento, RiportaSuDDT, RiportaSuFattura) Then
                Throw New Exception("er_InserisciNotaRigaOrdine")
            End If

            DBAziendaTran.Commit()
            DBAzienda.Close()
            Return True

        Catch ex As Exception
            If DBAziendaTran IsNot Nothing Then
                DBAziendaTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try

    End Function

    ''' <summary>
    ''' Inserisce la nota di riga dell'allestimento
    ''' </summary>
    Public Function InserisciNotaRigaAllestimento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal ChiaveAllestimento As Integer, ByVal Nota As String, ByVal TipoNota As TipoNota, ByVal RiportaSuAllestimento As Boolean, ByVal RiportaSuDDT As Boolean, ByVal RiportaSuFattura As Boolean) As Boolean

        Try

            'Inserisco il commento
            Dim cmmCommenti As New FunzioniCommenti(Login)
            'Valorizzo un hashtable per inserire piu chiavi
            Dim HashCampiChiave As New Hashtable
            ' The hashtable supplies the columns stored alongside the note text: row key,
            ' allestimento key, note type and the three report flags.
            HashCampiChiave.Add("CHIAVERIGA", ChiaveRiga)
            HashCampiChiave.Add("CHIAVEALLESTIMENTO", ChiaveAllestimento)
            ' The TipoNota enum is stored as its integer value.
            HashCampiChiave.Add("TIPONOTA", Integer.Parse(CInt(TipoNota)))
            ' Flags are stored as the lowercase strings "true" or "false".
            ' ModificaNotaRigaAllestimento writes the same strings, so both paths must keep this
            ' format.
            HashCampiChiave.Add("RIPORTASUALLESTIMENTO", RiportaSuAllestimento.ToString.ToLower)
            HashCampiChiave.Add("RIPORTASUDDT", RiportaSuDDT.ToString.ToLower)
            HashCampiChiave.Add("RIPORTASUFATTURA", RiportaSuFattura.ToString.ToLower)

            ' InserisciNuovoCommento returns the new note's key, and a key of 0 or less is treated
            ' as failure.
            Dim kNota As Integer = cmmCommenti.InserisciNuovoCommento(DBdata, DBdataTran, "dt_allven_rows_note", HashCampiChiave, Nota, True, "", False, "", False)

            If kNota <= 0 Then
                Throw New Exception("er_InserisciNuovoCommento")
            End If

            'Aggiorno il flag stampato dell'allestimento
            If RiportaSuAllestimento Then
                ' Only notes shown on the allestimento clear the header's printed flag, since they
                ' change what the printed allestimento contains. Notes meant only for DDT or
                ' invoice leave it untouched.
                If Not SettaFlagStampatoTestataAllestimentoVendita(DBdata, DBdataTran, ChiaveAllestimento, False) Then
                    Throw New Exception("er_SettaFlagStampatoTestataAllestimentoVendita_" & ChiaveAllestimento)
                End If
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Modifica una nota di riga dell'allestimento
    ''' </summary>
    Public Function ModificaNotaRigaAllestimento(ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal RiportaSuAllestimento As Boolean, ByVal RiportaSuDDT As Boolean, ByVal RiportaSuFattura As Boolean, ByVal KAllestimento As Integer) As Boolean

        ' Wrapper that commits the note edit and the optional printed-flag reset together, or
        ' rolls both back.
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction()

            ' The full overload returns False instead of throwing, so this throw is what leads to
            ' the rollback.
            If Not ModificaNotaRigaAllestimento(DBAzienda, DBAziendaTran, ChiaveNota, Nota, RiportaSuAllestimento, RiportaSuDDT, RiportaSuFattura, KAllestimento) Then
                Throw New Exception("er_ModificaNotaRigaAllestimento")
            End If

            DBAziendaTran.Commit()
            DBAzienda.Close()
            Return True

        Catch ex As Exception
            If DBAziendaTran IsNot Nothing Then
                DBAziendaTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try

    End Function

    ''' <summary>
    ''' Modifica la nota di riga dell'allestimento
    ''' </summary>
    Public Function ModificaNotaRigaAllestimento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal RiportaSuAllestimento As Boolean, ByVal RiportaSuDDT As Boolean, ByVal RiportaSuFattura As Boolean, ByVal KAllestimento As Integer) As Boolean
        Try
            'Modifico la nota della riga
            Dim cmmCommenti As New FunzioniCommenti(Login)
            Dim CampiDaModificare As New Collections.Specialized.StringCollection
            ' Only the text and the three report flags change. CHIAVERIGA, CHIAVEALLESTIMENTO and
            ' TIPONOTA keep their inserted values. Flags are quoted lowercase strings, matching
            ' the insert format.
            CampiDaModificare.Add("RIPORTASUALLESTIMENTO='" & RiportaSuAllestimento.ToString.ToLower & "'")
            CampiDaModificare.Add("RIPORTASUDDT='" & RiportaSuDDT.ToString.ToLower & "'")
            CampiDaModificare.Add("RIPORTASUFATTURA='" & RiportaSuFattura.ToString.ToLower & "'")

            ' The note is identified by ChiaveNota in dt_allven_rows_note, and a False result
            ' aborts the edit.
            Dim Ok As Boolean = cmmCommenti.ModificaCommento(DBdata, DBdataTran, "dt_allven_rows_note", ChiaveNota, Nota, CampiDaModificare, False, True)

            If Not Ok Then
                Throw New Exception("er_ModificaCommento")
            End If

            'Aggiorno il flag stampato dell'allestimento
            If RiportaSuAllestimento Then
                ' KAllestimento comes from the caller and is not read from the note, so the caller
                ' must pass the note's own allestimento key or the wrong header is flagged.
                If Not SettaFlagStampatoTestataAllestimentoVendita(DBdata, DBdataTran, KAllestimento, False) Then
                    Throw New Exception("er_SettaFlagStampatoTestataAllestimentoVendita_" & KAllestimento)
                End If
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Elimina una nota di riga dell'allestimento
    ''' </summary>
    Public Function EliminaNotaRigaAllestimento(ByVal ChiaveNota As Integer) As Boolean

        ' Wrapper that runs the single-note delete in its own transaction and rolls back on
        ' failure.
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction()

            ' The full overload logs and returns False, and this throw converts that into the
            ' rollback.
            If Not EliminaNotaRigaAllestimento(DBAzienda, DBAziendaTran, ChiaveNota) Then
                Throw New Exception("er_EliminaNotaRigaAllestimento")
            End If

            DBAziendaTran.Commit()
            DBAzienda.Close()
            Return True

        Catch ex As Exception
            If DBAziendaTran IsNot Nothing Then
                DBAziendaTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try

    End Function

    ''' <summary>
    ''' Elimina una nota di riga dell'allestimento
    ''' </summary>
    Public Function EliminaNotaRigaAllestimento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer) As Boolean
        ' Deletes one note by its key. Unlike insert and edit, it does not touch the header's
        ' printed flag.
        Try
            'Elimino la nota della riga
            Dim cmmCommenti As New FunzioniCommenti(Login)
            Dim condizioneWhere As New Collections.Specialized.StringCollection
            condizioneWhere.Add("CHIAVE=" & ChiaveNota)
            ' EliminaCommento receives the same CHIAVE filter style used to read a single note.
            Dim blnOk As Boolean = cmmCommenti.EliminaCommento(DBdata, DBdataTran, "dt_allven_rows_note", condizioneWhere)
            If Not blnOk Then
                Throw New Exception("er_EliminaCommento")
            End If
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Elimina le note di riga dell'allestimento.
    ''' </summary>
    ''' <param name="ChiaveRiga">Chiave della riga dell'allestimento.</param>
    Public Function EliminaNoteRigaAllestimento(ByVal ChiaveRiga As Integer, ByVal TipoNote As String) As Boolean

        ' Deletes the notes of one row, passing TipoNote unchanged to the overload that takes
        ' connection and transaction, inside a transaction owned here.
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction()

            'Cancello le note della riga
            If Not EliminaNoteRigaAllestimento(DBAzienda, DBAziendaTran, ChiaveRiga, TipoNote) Then
                ' The inner call's False is turned into an exception so the Catch rolls back.
                Throw New Exception("er_EliminaNoteRigaOfferta_" & ChiaveRiga)
            End If

            'Tutto tornato
            DBAziendaTran.Commit()
            DBAzienda.Close()
            Return True

        Catch ex As Exception
            ' A failure in Open or BeginTransaction leaves DBAziendaTran as Nothing, so no
            ' rollback is attempted.
            If DBAziendaTran IsNot Nothing Then
                DBAziendaTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try


    End Function


End Class
