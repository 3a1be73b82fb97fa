' Product maintenance routines: deleting a product's unit-of-measure rows, computing and saving
' additional parameters, dimensions and unit conversions under two configuration flags, reading
' CONAI classes, and writing alert rows. Most operations come as a pair. A public overload without
' a connection opens one from Login.DBAziendaString, starts a transaction, and calls the overload
' that takes the connection and transaction. It then commits or rolls back and closes the
' connection in Finally. The inner overloads log failures through Utility.LogRecord and return
' False or Nothing instead of throwing. Callers therefore check each result and throw, which is
' what reaches their rollback.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Partial Public Class FunzioniProdotti

#Region " Modifica caratteristiche aziendali prodotto "

    ''' <summary>
    ''' Runs the delete in its own connection and transaction. It commits only when the inner
    ''' overload returns True, and any exception is logged, rolled back and reported as False.
    ''' </summary>
    Public Function EliminaUMProdottoDaCodProd(ByVal CodProdotto As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction()

            ' The inner overload catches its own errors and returns False, so this Throw is the
            ' only way a failed delete reaches the Catch and the rollback.
            If EliminaUMProdottoDaCodProd(DBData, DBDataTran, CodProdotto) = False Then Throw New Exception("er_EliminaUMProdottoDaCodProd_" & CodProdotto)

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing when Open or BeginTransaction failed, so there is then
            ' no transaction to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            ' The connection is closed inside Try on success, so this covers only the failure
            ' paths, including a failed Open.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Works inside the caller's connection and transaction and never commits or rolls back; the
    ''' caller decides. The product code is trimmed before it is placed in the condition.
    ''' </summary>
    Public Function EliminaUMProdottoDaCodProd(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByVal CodProdotto As String) As Boolean

        Try
            Dim Condizione As New System.Collections.Specialized.StringCollection
            ' The whole WHERE fragment is one string in the collection, with the code passed
            ' through Utility.ValidateString using MatchType.SQL before quoting.
            Condizione.Add("CODICEPRODOTTO='" & Utility.ValidateString((CodProdotto & "").Trim, MatchType.SQL) & "'")

            ' Only a negative count is treated as failure, so a product that has no rows in
            ' an_prod_um still returns True.
            If Utility.DeleteRecord(DBData, DBDataTran, _
                                    "an_prod_um", _
                                    Condizione, True) < 0 Then Throw New Exception("er_EliminaUMProdottoDaCodProd_" & CodProdotto)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Runs only when CALCDATILORVAVEL is set to true and the product type appears in
    ''' TIPICALCDATILORVAVEL. It then saves the additional parameters with the computed label group,
    ''' writes the dimensions, and upserts the unit-of-measure conversions. When the flag is on but
    ''' the type is not listed, the product's unit-of-measure rows are deleted instead. When the
    ''' flag is off or missing, nothing is written and True is returned. Writes use
    ''' DBData/DBDataTran and product reads use DBDataRead.
    ''' </summary>
    Public Function Lorvavel_ImpostaParametriProdotto(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByRef DBDataRead As System.Data.Odbc.OdbcConnection, ByVal CodiceProdotto As String, ByVal TipoProdotto As String, ByVal ListaParamProd As Dictionary(Of String, String), ByVal UmProdStd As String) As Boolean

        Try

            ' Helper objects are created per call from the current Login, so they share the same
            ' company and user context as this class.
            Dim Funzp As New FunzioniPegasoWeb(Me.Login)
            Dim FunzioniPA As New FunzioniParametriAggiuntivi(Login)

            Dim FunzMig As New FunzioniMigrazioniDati(Login)

            'parametri aggiuntivi
            Dim ConfigParProd As System.Collections.ArrayList
            Dim HtDatiProdotto As Hashtable

            Dim ParaAgg As FunzioniMigrazioniDati.Air_DatiMisure

            ' Trimmed once here so the blank test and TipoInLista below compare the trimmed type;
            ' a Nothing type becomes an empty string.
            TipoProdotto = (TipoProdotto & "").Trim

            ' AndAlso stops before parsing when the key is missing or blank. Boolean.Parse accepts
            ' only "True" or "False" in any case, so other text such as "1" throws and is caught
            ' below, and the method returns False.
            If ListaParamProd.ContainsKey("CALCDATILORVAVEL") AndAlso (ListaParamProd("CALCDATILORVAVEL") & "").Trim <> "" AndAlso _
                Boolean.Parse((ListaParamProd("CALCDATILORVAVEL") & "").Trim) Then

                ' The type qualifies only when it appears in the list text as a whole code, not
                ' bounded by letters or digits. A blank type never qualifies.
                If ListaParamProd.ContainsKey("TIPICALCDATILORVAVEL") AndAlso (TipoProdotto & "").Trim <> "" AndAlso _
                    TipoInLista((ListaParamProd("TIPICALCDATILORVAVEL") & "").Trim, TipoProdotto) Then

                    ' recupera la configurazione dei parametri aggiuntivi
                    ConfigParProd = FunzioniPA.RecuperaListaConfigurazioneParametriAggDiTabella("an_prod_pa", True)
                    ' Without the field configuration for an_prod_pa nothing can be mapped, so the
                    ' routine fails before any write.
                    If ConfigParProd Is Nothing Then Throw New Exception("er_RecuperaListaConfigurazioneParametriAggDiTabella an_prod_pa")

                    'recupera i dati del prodotto
                    HtDatiProdotto = Funzp.EstrapolaDatiDaCodice(DBDataRead, CodiceProdotto, "PRODOTTO", TipoProdotto)
                    If HtDatiProdotto Is Nothing Then Throw New Exception("er_EstrapolaDatiDaCodice_" & CodiceProdotto & "_" & TipoProdotto)

                    'salvo i parametri aggiuntivi
                    If HtDatiProdotto.Count > 0 Then

                        Dim CodDiametro As String
                        Dim CodAccoppiato1 As String
                        Dim CodAccoppiato2 As String
                        Dim CodAccoppiato3 As String

                        CodDiametro = ""
                        CodAccoppiato1 = ""
                        CodAccoppiato2 = ""
                        CodAccoppiato3 = ""

                        ' Each of the four codes stays empty when its key is missing or blank, so
                        ' the label-group lookup compares that column against an empty code.
                        If HtDatiProdotto.ContainsKey("DIAMETRO") AndAlso ((HtDatiProdotto("DIAMETRO") & "").Trim <> "") Then
                            CodDiametro = (HtDatiProdotto("DIAMETRO") & "").Trim
                        End If
                        If HtDatiProdotto.ContainsKey("ACCOPP1") AndAlso ((HtDatiProdotto("ACCOPP1") & "").Trim <> "") Then
                            CodAccoppiato1 = (HtDatiProdotto("ACCOPP1") & "").Trim
                        End If
                        If HtDatiProdotto.ContainsKey("ACCOPP2") AndAlso ((HtDatiProdotto("ACCOPP2") & "").Trim <> "") Then
                            CodAccoppiato2 = (HtDatiProdotto("ACCOPP2") & "").Trim
                        End If
                        If HtDatiProdotto.ContainsKey("ACCOPP3") AndAlso ((HtDatiProdotto("ACCOPP3") & "").Trim <> "") Then
                            CodAccoppiato3 = (HtDatiProdotto("ACCOPP3") & "").Trim
                        End If

                        ' Matches label groups for the current company or with no company, with
                        ' blank STATO, and exact equality on the diameter and all three coupled
                        ' codes. Example: DIAMETRO "D10" with only ACCOPP1 "X" matches a row with
                        ' CODICEDIAMETRO 'D10', CODICEACCOPPIATO1 'X' and the other two columns
                        ' ''.
                        Dim sql1stringa As String = "SELECT CODICE FROM airp_gruppietichetta WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') AND CODICEDIAMETRO = '" & Utility.ValidateString((CodDiametro & "").Trim, MatchType.SQL) & "' AND CODICEACCOPPIATO1 = '" & Utility.ValidateString((CodAccoppiato1 & "").Trim, MatchType.SQL) & "' AND CODICEACCOPPIATO2 = '" & Utility.ValidateString((CodAccoppiato2 & "").Trim, MatchType.SQL) & "' AND CODICEACCOPPIATO3 = '" & Utility.ValidateString((CodAccoppiato3 & "").Trim, MatchType.SQL) & "'"
                        Dim cmdsql1 As New Odbc.OdbcCommand(sql1stringa, DBData, DBDataTran)
                        ' ExecuteScalar takes the first column of the first row returned. When no
                        ' group matches, the Nothing result becomes an empty string, so the
                        ' parameter is saved blank instead of failing.
                        Dim CodGruppoEtichetta As String = (cmdsql1.ExecuteScalar & "").Trim

                        Dim ParaProd As New ArrayList
                        Dim Parametro As New FunzioniParametriAggiuntivi.SingoloParametro

                        ' Builds one parameter per configured field, in configuration order. A
                        ' field with no product value keeps the Valore of a newly created
                        ' SingoloParametro.
                        For Each ParamProd As FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg In ConfigParProd
                            Parametro = New FunzioniParametriAggiuntivi.SingoloParametro
                            Parametro.Campo = ParamProd.Campo
                            Parametro.Tipo = ParamProd.Tipo
                            ' GRUPPOETICHETTA always takes the computed group, matched ignoring
                            ' case, even when the product data holds its own value for that field.
                            If String.Equals("GRUPPOETICHETTA", Parametro.Campo, StringComparison.InvariantCultureIgnoreCase) Then
                                Parametro.Valore = CodGruppoEtichetta
                            ElseIf HtDatiProdotto.ContainsKey((ParamProd.Campo & "").Trim.ToUpper) Then
                                Parametro.Valore = HtDatiProdotto((ParamProd.Campo & "").Trim.ToUpper)
                            End If
                            Parametro.Lunghezza = ParamProd.Lunghezza
                            ParaProd.Add(Parametro)
                        Next

                        ' Upsert: an existing an_prod_pa row for the code is modified, otherwise a
                        ' new one is inserted, both inside the same transaction.
                        If FunzioniPA.PresenzaParametriAgg(DBData, DBDataTran, "an_prod_pa", FunzioniParametriAggiuntivi.keyType.codice, CodiceProdotto, True) Then
                            'rem modifica
                            If FunzioniPA.ModificaParametriAgg(DBData, DBDataTran, "an_prod_pa", FunzioniParametriAggiuntivi.keyType.codice _
                                                            , (CodiceProdotto & "").Trim, ParaProd, True, 1) = False Then
                                Throw New Exception("er_ModificaParametriAgg_" & (CodiceProdotto & "").Trim)
                            End If
                        Else
                            'rem inserisci
                            If FunzioniPA.InserisciParametriAgg(DBData, DBDataTran, "an_prod_pa", FunzioniParametriAggiuntivi.keyType.codice _
                                                            , (CodiceProdotto & "").Trim, ParaProd, True) = False Then
                                Throw New Exception("er_InserisciParametriAgg_" & (CodiceProdotto & "").Trim)
                            End If
                        End If

                    End If

                    ' This instance is replaced at once by the value the calculation returns.
                    ParaAgg = New FunzioniMigrazioniDati.Air_DatiMisure

                    'calcola le misure del prodotto
                    ParaAgg = FunzMig.Lorvavel_CalcParametriProdotto(DBDataRead, CodiceProdotto, HtDatiProdotto)
                    ' The calculation reports failure by returning a result with an empty
                    ' CodProdotto, which is turned into an exception here.
                    If (ParaAgg.CodProdotto & "").Trim = "" Then
                        Throw New Exception("er_Lorvavel_CalcParametriProdotto_" & CodiceProdotto)
                    End If

                    'aggiorna le dimensioni del prodotto
                    Dim MisureProdotto As String
                    ' "N0" rounds to a whole number with group separators, and the commas are then
                    ' removed. Example with comma grouping: 1234.6 becomes "1,235", then "1235",
                    ' giving a text such as "1235x800x600".
                    MisureProdotto = ParaAgg.Dim_Lunghezza.ToString("N0").Replace(",", "") & "x"
                    MisureProdotto &= ParaAgg.Dim_Larghezza.ToString("N0").Replace(",", "") & "x"
                    MisureProdotto &= ParaAgg.Dim_Altezza.ToString("N0").Replace(",", "")

                    'rem scrive dati articolo
                    If ModificaDimensioniArticoli(DBData, DBDataTran, CodiceProdotto, MisureProdotto, ParaAgg.Dim_Lunghezza, ParaAgg.Dim_Larghezza, ParaAgg.Dim_Altezza _
                                                  , ParaAgg.AreaIng, ParaAgg.Volume, ParaAgg.VolumeIng, ParaAgg.Peso, ParaAgg.PesoConai) = False Then
                        Throw New Exception("er_ModificaDimensioniProdotto_" & CodiceProdotto)
                    End If

                    ' Each entry in HashUmVal is a unit code mapped to its value. Units already
                    ' stored for the product are updated by their key and new ones are inserted.
                    ' Stored units absent from HashUmVal are left untouched, and a Nothing table
                    ' writes no units.
                    Dim UmProd As New UMProdotto
                    If ParaAgg.HashUmVal IsNot Nothing Then
                        For Each voce As DictionaryEntry In ParaAgg.HashUmVal
                            ' Entries with a blank unit code are skipped rather than written.
                            If (voce.Key & "").Trim <> "" Then
                                UmProd = RecuperaUMProdottoDaProdUM(DBData, DBDataTran, CodiceProdotto, (voce.Key & "").Trim, False, 0)
                                ' A key above zero means an existing row was found; otherwise the
                                ' unit is treated as new.
                                If UmProd.Chiave > 0 Then
                                    'rem modifica
                                    If ModificaUMProdotto(DBData, DBDataTran, UmProd.Chiave, (voce.Key & "").Trim, voce.Value) = False Then
                                        Throw New Exception("er_ModificaUMProdotto_" & UmProd.Chiave)
                                    End If
                                Else
                                    'rem inserisce
                                    If InserisciUMProdotto(DBData, DBDataTran, CodiceProdotto, (voce.Key & "").Trim, voce.Value) = False Then
                                        Throw New Exception("er_InserisciUMProdotto_" & CodiceProdotto & "_" & voce.Key)
                                    End If
                                End If
                            End If
                        Next
                    End If

                Else
                    'rem elimina i fissi
                    If EliminaUMProdottoDaCodProd(DBData, DBDataTran, CodiceProdotto) = False Then Throw New Exception("er_EliminaUMProdottoDaCodProd_" & CodiceProdotto)

                End If
            End If

            ' Also reached when CALCDATILORVAVEL is missing, blank or False, in which case nothing
            ' was written.
            Return True

        Catch ex As Exception
            ' No rollback here: the transaction belongs to the caller, who must roll back when
            ' this returns False.
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Ordinal, case-sensitive search for Tipo as a whole token; any character that is not a letter
    ''' or digit works as a separator. Example: in "A1,B2,AB", "B" is found at 3 but followed by
    ''' '2', then at 7 but preceded by 'A', so the result is False. "AB" at 6 ends the string, so
    ''' the result is True.
    ''' </summary>
    Private Function TipoInLista(ByVal Lista As String, ByVal Tipo As String) As Boolean
        Dim Pos As Integer = Lista.IndexOf(Tipo, StringComparison.Ordinal)
        While Pos <> -1
            Dim Fine As Integer = Pos + Tipo.Length
            If (Pos = 0 OrElse Not Char.IsLetterOrDigit(Lista(Pos - 1))) AndAlso _
               (Fine = Lista.Length OrElse Not Char.IsLetterOrDigit(Lista(Fine))) Then Return True
            ' Restarting one position after the last hit lets overlapping occurrences be checked
            ' too.
            Pos = Lista.IndexOf(Tipo, Pos + 1, StringComparison.Ordinal)
        End While
        Return False
    End Function

    ''' <summary>
    ''' Same gate as the Lorvavel routine but driven by CALCDATIELMETO and TIPICALCDATIELMETO. It
    ''' saves only the additional parameters and always blanks CODICEAS400. Measures and
    ''' unit-of-measure rows are not touched, and nothing is deleted when the type is not listed.
    ''' </summary>
    Public Function Elmeto_ImpostaParametriProdotto(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByRef DBDataRead As System.Data.Odbc.OdbcConnection, ByVal CodiceProdotto As String, ByVal TipoProdotto As String, ByVal ListaParamProd As Dictionary(Of String, String)) As Boolean

        Try

            Dim Funzp As New FunzioniPegasoWeb(Me.Login)
            Dim FunzioniPA As New FunzioniParametriAggiuntivi(Login)

            Dim FunzMig As New FunzioniMigrazioniDati(Login)

            'parametri aggiuntivi
            Dim ConfigParProd As System.Collections.ArrayList
            Dim HtDatiProdotto As Hashtable

            ' Trimmed for the same reason as in the Lorvavel routine, so the blank test and token
            ' match see the trimmed type.
            TipoProdotto = (TipoProdotto & "").Trim

            'salvo i parametri aggiuntivi
            If ListaParamProd.ContainsKey("CALCDATIELMETO") AndAlso (ListaParamProd("CALCDATIELMETO") & "").Trim <> "" AndAlso _
                Boolean.Parse((ListaParamProd("CALCDATIELMETO") & "").Trim) Then
                ' Boolean.Parse on the flag behaves as in the Lorvavel routine: text other than
                ' "True" or "False" throws, and the method returns False.
                If ListaParamProd.ContainsKey("TIPICALCDATIELMETO") AndAlso (TipoProdotto & "").Trim <> "" AndAlso _
                    TipoInLista((ListaParamProd("TIPICALCDATIELMETO") & "").Trim, TipoProdotto) Then

                    ' recupera la configurazione dei parametri aggiuntivi
                    ConfigParProd = FunzioniPA.RecuperaListaConfigurazioneParametriAggDiTabella("an_prod_pa", True)
                    ' A missing configuration aborts before the product is read or anything is
                    ' written.
                    If ConfigParProd Is Nothing Then Throw New Exception("er_RecuperaListaConfigurazioneParametriAggDiTabella an_prod_pa")

                    'recupera i dati del  prodotto
                    HtDatiProdotto = Funzp.EstrapolaDatiDaCodice(DBDataRead, CodiceProdotto, "PRODOTTO", TipoProdotto)
                    If HtDatiProdotto Is Nothing Then Throw New Exception("er_EstrapolaDatiDaCodice_" & CodiceProdotto & "_" & TipoProdotto)


                    ' With no product data nothing is written and the method still returns True.
                    If HtDatiProdotto.Count > 0 Then

                        Dim ParaProd As New ArrayList
                        Dim Parametro As New FunzioniParametriAggiuntivi.SingoloParametro

                        ' Fields are mapped from the product data by their trimmed, uppercased
                        ' names; fields with no product value keep the default Valore.
                        For Each ParamProd As FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg In ConfigParProd
                            Parametro = New FunzioniParametriAggiuntivi.SingoloParametro
                            Parametro.Campo = ParamProd.Campo
                            Parametro.Tipo = ParamProd.Tipo
                            ' This comparison is exact and case-sensitive, unlike the
                            ' GRUPPOETICHETTA match in the Lorvavel routine.
                            If ParamProd.Campo = "CODICEAS400" Then
                                Parametro.Valore = ""

                            ElseIf HtDatiProdotto.ContainsKey((ParamProd.Campo & "").Trim.ToUpper) Then
                                Parametro.Valore = HtDatiProdotto((ParamProd.Campo & "").Trim.ToUpper)
                            End If
                            Parametro.Lunghezza = ParamProd.Lunghezza
                            ParaProd.Add(Parametro)
                        Next


                        ' Same upsert on an_prod_pa as the Lorvavel routine, keyed on the product
                        ' code within the caller's transaction.
                        If FunzioniPA.PresenzaParametriAgg(DBData, DBDataTran, "an_prod_pa", FunzioniParametriAggiuntivi.keyType.codice, CodiceProdotto, True) Then
                            'rem modifica
                            If FunzioniPA.ModificaParametriAgg(DBData, DBDataTran, "an_prod_pa", FunzioniParametriAggiuntivi.keyType.codice _
                                                            , (CodiceProdotto & "").Trim, ParaProd, True, 1) = False Then
                                Throw New Exception("er_ModificaParametriAgg_" & (CodiceProdotto & "").Trim)
                            End If
                        Else
                            'rem inserisci
                            If FunzioniPA.InserisciParametriAgg(DBData, DBDataTran, "an_prod_pa", FunzioniParametriAggiuntivi.keyType.codice _
                                                            , (CodiceProdotto & "").Trim, ParaProd, True) = False Then
                                Throw New Exception("er_InserisciParametriAgg_" & (CodiceProdotto & "").Trim)
                            End If
                        End If


                    End If

                End If
            End If

            Return True

        Catch ex As Exception
            ' As in the Lorvavel routine, the caller owns the transaction and must roll back on
            ' False.
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Reads the row the enumerator currently points at, so the caller must already have called
    ''' MoveNext with a True result. A missing column or a failed conversion is logged and gives
    ''' Nothing.
    ''' </summary>
    Private Function RiempiStrutturaClasseConai(ByVal RigheDati As IEnumerator(Of DataRow)) As ClasseConai

        Try
            Dim ClasseConai As New ClasseConai

            ClasseConai.Codice = RigheDati.Current("CODICE")
            ClasseConai.Descrizione = RigheDati.Current("DESCRIZIONE")
            ClasseConai.ContributiKG = RigheDati.Current("CONTRIBKG")
            ClasseConai.VoceSpesa = RigheDati.Current("VOCEDISPESA")

            Return ClasseConai

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection and reads without a transaction; a connection or query failure
    ''' gives Nothing.
    ''' </summary>
    Public Function RecuperaClasseConai(ByVal Codice As String) As ClasseConai
        Dim DBData As New Odbc.OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim ClasseConai As ClasseConai
            Dim DBDataTran As Odbc.OdbcTransaction = Nothing
            ClasseConai = RecuperaClasseConai(DBData, DBDataTran, Codice)

            DBData.Close()

            Return ClasseConai

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function
    ''' <summary>
    ''' Convenience overload for an open connection without a transaction; it passes Nothing as the
    ''' transaction.
    ''' </summary>
    Public Function RecuperaClasseConai(ByRef DBData As Odbc.OdbcConnection, ByVal Codice As String) As ClasseConai
        Try

            Return RecuperaClasseConai(DBData, Nothing, Codice)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Looks up a CONAI class by code among rows for the current company or with no company, with
    ''' blank STATO, doubling quotes in the code. When no row matches, an empty ClasseConai is
    ''' returned rather than Nothing, so Nothing signals an error.
    ''' </summary>
    Public Function RecuperaClasseConai(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Codice As String) As ClasseConai
        Try

            Dim sql As String

            sql = "SELECT * FROM an_prod_clsconai WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') "
            sql &= " AND CODICE = '" & (Codice & "").Replace("'", "''") & "'"

            ' The transaction is passed through as received and may be Nothing when called from
            ' the overloads above.
            Dim DReader As IEnumerator(Of DataRow) = Me.Utility.GetIEnumerator(DBData, DBDataTran, sql, Nothing)
            If DReader Is Nothing Then Throw New Exception("er_GetIEnumerator_" & sql)

            Dim ClasseConai As New ClasseConai

            ' Each matching row overwrites the previous result, so with several matches the last
            ' row enumerated wins. A row that fails to map turns the result into Nothing.
            While DReader.MoveNext
                ClasseConai = RiempiStrutturaClasseConai(DReader)
            End While

            Return ClasseConai

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region

#Region " Test Sicurezza Prodotto"

    ''' <summary>
    ''' Inserts one alert row in its own connection and transaction. It commits only on success, and
    ''' any failure is rolled back and returned as False.
    ''' </summary>
    Public Function InserisciTM_AlertProd(ByVal CodiceProdotto As String _
                                            , ByVal Critici As Boolean _
                                            , ByVal AltaRotazione As String _
                                            , ByVal Strategici As Boolean _
                                            , ByVal NrRiga As Integer _
                                            , ByVal Esito As String) As Boolean

        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction()

            If InserisciTM_AlertProd(DBData, DBDataTran, CodiceProdotto _
                                     , Critici, AltaRotazione, Strategici, NrRiga, Esito) = False Then
                Throw New Exception("er_InserisciTM_ParametriControlloQualita")
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function
    ''' <summary>
    ''' Adds one row to tm_prod_alertmaga, assigning the next CODICE itself. It works with or
    ''' without a caller's transaction and never commits.
    ''' </summary>
    Public Function InserisciTM_AlertProd(ByRef DBdata As System.Data.Odbc.OdbcConnection _
                                          , ByRef DBdataTran As System.Data.Odbc.OdbcTransaction _
                                          , ByVal CodiceProdotto As String _
                                          , ByVal Critici As Boolean _
                                          , ByVal AltaRotazione As String _
                                          , ByVal Strategici As Boolean _
                                          , ByVal NrRiga As Integer _
                                          , ByVal Esito As String) As Boolean
        Try

            Dim Codice As Integer = 0

            Dim sql As String = ""

            ' The next code is the table-wide maximum plus one, with no company filter, or 1 when
            ' the table is empty. Example: with a highest CODICE of 41 the new row gets 42.
            sql = "SELECT COALESCE(MAX(CODICE)+1,1) FROM tm_prod_alertmaga  "

            Dim comando As Odbc.OdbcCommand = Nothing
            ' A command on a connection with a pending OdbcTransaction must be given that
            ' transaction, so both forms are built depending on whether one was passed.
            If DBdataTran Is Nothing Then
                comando = New Odbc.OdbcCommand(sql, DBdata)
            Else
                comando = New Odbc.OdbcCommand(sql, DBdata, DBdataTran)
            End If
            Dim strCodice As String = (comando.ExecuteScalar & "")
            If strCodice <> "" Then
                Codice = Integer.Parse(strCodice)
            End If

            ' The fixed leading columns mark the row as not in use, with a database timestamp and
            ' the user, application and company taken from Login. An empty STATO matches the
            ' active-row filters used elsewhere in this class.
            sql = "INSERT INTO tm_prod_alertmaga (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            sql &= "CODICE,CODICEPRODOTTO,CRITICO,ALTAROTAZIONE,STRATEGICI,RIGAFILE,ESITO)"
            sql &= " VALUES(0,'','',"
            sql &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            sql &= "'" & Login.Azienda & "',"
            sql &= "'',"
            sql &= Codice & ","
            sql &= "'" & Utility.ValidateString(CodiceProdotto & "", MatchType.SQL) & "',"
            sql &= Utility.Convert_BooleanToInt(Critici) & ","
            ' CBool accepts "True" or "False" and numeric strings, where "0" is false and other
            ' numbers are true. Any other text throws, and the method returns False.
            sql &= Utility.Convert_BooleanToInt(CBool(AltaRotazione)) & ","
            sql &= Utility.Convert_BooleanToInt(Strategici) & ","
            sql &= NrRiga & ","
            sql &= "'" & Utility.ValidateString(Esito & "", MatchType.SQL) & "')"

            If DBdataTran Is Nothing Then
                comando = New Odbc.OdbcCommand(sql, DBdata)
            Else
                comando = New Odbc.OdbcCommand(sql, DBdata, DBdataTran)
            End If

            ' Exactly one affected row is required; any other count is treated as a failed insert.
            If comando.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_insert_tm_prod_alertmaga")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Wraps the deletion of the alert rows in its own connection and transaction, committing only
    ''' when the inner overload reports success.
    ''' </summary>
    Public Function EliminaRigheTempAlertProd() As Boolean

        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction()

            If EliminaRigheTempAlertProd(DBData, DBDataTran) = False Then
                Throw New Exception("er_EliminaRigheTempAlertProd")
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function
#End Region

End Class
