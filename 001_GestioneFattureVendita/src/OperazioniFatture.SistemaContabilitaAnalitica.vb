' Builds the confirm footer for the analytic-split window of a sales invoice, then checks and
' saves the split the user posted, and checks the numbered rateorisconto rows. The methods read
' the invoice key from Request("chiavefattura") and the other values from posted fields named by
' prefix and suffix: n_popupconto_<account> gives an account's row count; val_, cdc_ and vdc_ with
' _<account>_<index> give each split row; ncontixratris gives the rateorisconto row count; and
' conto_, datacompini_, datacompfine_ and importo_ with _<n> give those rows. Each method opens
' its own ODBC connection on Login.DBAziendaString and closes it in Finally, so no connection is
' shared between calls. The check functions return an empty string when the data passes, an at_
' key for input the user must correct, or an er_ key after logging an exception, while the save
' reports its outcome through VaiSchedaFattura. The check and the save parse the same field names,
' so renaming a field on one side breaks the other.
Imports PWKernel
Imports PWReport
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Account lookups in ControllaDatiRateoRisconto are made through this instance field.
    ''' </summary>
    Private FunzioniAnagraficheCoge As PWKernel.FunzioniAnagraficheCoge

    ''' <summary>
    ''' Returns a table with one row and one cell that holds only the right-aligned confirm button.
    ''' On any exception it logs and returns Nothing, so a caller that adds the result to a page
    ''' must allow for that.
    ''' </summary>
    Private Function GeneraWindowSistemaContabilitaAnalitica_Tabella_Footer(ByRef Url As String) As System.Web.UI.WebControls.Table

        Try
            Dim TextBox_Supporto As System.Web.UI.WebControls.TextBox = Nothing
            Dim Tabella_Footer As New System.Web.UI.WebControls.Table
            Tabella_Footer.CssClass = "WhiteTable"

            Dim Riga As New System.Web.UI.WebControls.TableRow
            Dim Cella As New System.Web.UI.WebControls.TableCell
            Cella.HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Right

            Dim ButtonConferma As New System.Web.UI.HtmlControls.HtmlInputButton
            ButtonConferma.ID = "ButtonConferma"
            ButtonConferma.Attributes.Add("class", "ButtonGray")
            ' Confirm re-posts the same Url with confermato=true into the container named by
            ' container2. The container is JavaScript-encoded; the Url goes as it is into the
            ' single-quoted literal, where its GeneraUrl fragments run.
            ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowsistcontaanal');DeActivateFunctionKeyList('toolwindowsistcontaanal');AjaxExecute('" + Url + "&confermato=true','" + System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) + "','POST','windowsistcontaanal');")
            ButtonConferma.Value = Language.Translate("conferma", "")
            Cella.Controls.Add(ButtonConferma)

            Riga.Cells.Add(Cella)
            Tabella_Footer.Rows.Add(Riga)

            Return Tabella_Footer

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Checks the posted split against the stored records. For each counterpart account, the val_
    ''' amounts summed over its rows must equal the sum of the stored Importo values. Returns ""
    ''' when they match; otherwise at_centrodicosto, at_vocecosto or at_coan names the first rule
    ''' broken.
    ''' </summary>
    Private Function ControllaDatiSistContabilitaAnalitica() As String

        Dim DBWeb As New System.Data.Odbc.OdbcConnection
        Try
            DBWeb.ConnectionString = Login.DBAziendaString
            DBWeb.Open()

            ' Stored totals are keyed by trimmed Contropartita, posted totals by trimmed group
            ' key, and NumContiPadri holds the last posted row index for each group key.
            Dim CoanContrContiClienti As New Dictionary(Of String, Decimal)
            Dim CoanContrContiClientiSupp As New Dictionary(Of String, Decimal)
            Dim NumContiPadri As New Dictionary(Of String, Integer)

            ' Stored records come back grouped under an account key, with each group an ArrayList
            ' of CoAnFattura.
            Dim ListaCoanContrConto As Dictionary(Of String, ArrayList) = FunzioniFattureVendita.RecuperaListaCoAnFatturaRaggrConto(DBWeb, Request("chiavefattura"), True)

            If Not ListaCoanContrConto Is Nothing AndAlso ListaCoanContrConto.Count > 0 Then
                For Each ElementCoanContrConto As KeyValuePair(Of String, ArrayList) In ListaCoanContrConto
                    For Each CoanContrConto As PWKernel.FunzioniFattureVendita.CoAnFattura In ElementCoanContrConto.Value
                        If Not CoanContrContiClienti.ContainsKey((CoanContrConto.Contropartita & "").Trim) Then
                            CoanContrContiClienti.Add((CoanContrConto.Contropartita & "").Trim, CoanContrConto.Importo)
                        Else
                            CoanContrContiClienti((CoanContrConto.Contropartita & "").Trim) += CoanContrConto.Importo
                        End If
                    Next

                    If Not NumContiPadri.ContainsKey((ElementCoanContrConto.Key & "").Trim) Then
                        ' The popup posts a row count, so subtracting 1 gives the last zero-based
                        ' index. A missing or non-numeric count makes Integer.Parse throw, and the
                        ' method then returns er_ControllaDatiSistContabilita. A count of 0 gives
                        ' -1, so the row loop never runs and the account gets no posted total.
                        NumContiPadri.Add((ElementCoanContrConto.Key & "").Trim, Integer.Parse((Request("n_popupconto_" & (ElementCoanContrConto.Key & "").Trim) & "").Trim) - 1)
                    End If
                Next
            End If

            Dim ContoPadre As String = ""
            For Each Valori As KeyValuePair(Of String, Integer) In NumContiPadri
                ContoPadre = (Valori.Key & "").Trim

                Dim ContatoreRighe As Integer = 0
                Dim TotaleImportoRaggr As Decimal = 0
                ' The bound is inclusive: a count of 3 gives indexes 0, 1 and 2.
                For ContatoreRighe = 0 To Valori.Value
                    TotaleImportoRaggr = 0

                    ' A row with an empty val_ skips the field checks and adds 0 to the total.
                    If (Request("val_" & (Valori.Key & "").Trim & "_" & ContatoreRighe.ToString) & "").Trim <> "" Then
                        ' The comma becomes a dot before parsing with FormatoDecimali, so an
                        ' amount typed with either separator reaches the parser in the same form.
                        TotaleImportoRaggr = Decimal.Parse((Request("val_" & (Valori.Key & "").Trim & "_" & ContatoreRighe.ToString) & "").Trim.Replace(",", "."), FormatoDecimali)

                        ' A row with an amount needs a cdc_ value, and once cdc_ is set it also
                        ' needs vdc_. A missing cdc_ is reported before a missing vdc_.
                        If (Request("cdc_" & (Valori.Key & "").Trim & "_" & ContatoreRighe.ToString) & "").Trim <> "" Then
                            If (Request("vdc_" & (Valori.Key & "").Trim & "_" & ContatoreRighe.ToString) & "").Trim = "" Then
                                Return "at_vocecosto"
                            End If
                        Else
                            Return "at_centrodicosto"
                        End If
                    End If

                    ' Row amounts accumulate per group key even when they are zero, so every group
                    ' with at least one row gets an entry.
                    If CoanContrContiClientiSupp.ContainsKey((Valori.Key & "").Trim) Then
                        CoanContrContiClientiSupp((Valori.Key & "").Trim) += TotaleImportoRaggr
                    Else
                        CoanContrContiClientiSupp.Add((Valori.Key & "").Trim, TotaleImportoRaggr)
                    End If
                Next
            Next

            Dim TotaleImportoSupp As Decimal = 0
            ' Each stored counterpart must find an equal posted total under the same trimmed
            ' string. For example, a stored 100 against posted rows of 60 and 40 passes, while 60
            ' and 30 returns at_coan. Posted totals with no matching stored counterpart are not
            ' checked.
            If Not CoanContrContiClienti Is Nothing AndAlso CoanContrContiClienti.Count > 0 Then
                For Each Valori As KeyValuePair(Of String, Decimal) In CoanContrContiClienti
                    If Not CoanContrContiClientiSupp.ContainsKey(Valori.Key) Then
                        Return "at_coan"
                    Else
                        TotaleImportoSupp = CoanContrContiClientiSupp(Valori.Key)

                        If TotaleImportoSupp <> Valori.Value Then
                            Return "at_coan"
                        End If
                    End If
                Next
            End If

            Return ""

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Any exception, including a parse failure on posted input, is logged and reported as
            ' this key instead of propagating.
            Return "er_ControllaDatiSistContabilita"
        Finally
            If DBWeb.State <> ConnectionState.Closed Then
                DBWeb.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Replaces the invoice's stored split in one transaction. It deletes the stored records that
    ''' have no ContoClie, merges the posted rows into amounts, and hands them to SuddividiVociCoan.
    ''' Success commits and navigates with ok_modificadaticont; any failure rolls back and navigates
    ''' with er_modificadaticont.
    ''' </summary>
    Private Sub SistemaDatiContabilitaAnalitica()

        Dim DBWeb As New System.Data.Odbc.OdbcConnection
        Dim Trans As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBWeb.ConnectionString = Login.DBAziendaString
            DBWeb.Open()
            Trans = DBWeb.BeginTransaction

            Dim Fattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBWeb, Trans, Request("chiavefattura"))
            ' A header whose Chiave is not positive is treated as not found, and the whole save is
            ' aborted.
            If Not Fattura.Chiave > 0 Then
                Throw New Exception("er_RecuperaTestataFatturaVendita_" & Request("chiavefattura"))
            End If
            Dim NumRigheContoPadre As New Dictionary(Of String, Integer)

            Dim ListaCoanContoCliente As ArrayList = FunzioniFattureVendita.RecuperaListaCoAnFattura(DBWeb, Trans, Fattura.Chiave)
            If Not ListaCoanContoCliente Is Nothing AndAlso ListaCoanContoCliente.Count > 0 Then
                For Each Riga As PWKernel.FunzioniFattureVendita.CoAnFattura In ListaCoanContoCliente
                    ' Only records with an empty ContoClie are deleted, and only their accounts
                    ' are read back from the form. All other records are left as they are.
                    If (Riga.ContoClie & "").Trim = "" Then
                        If Not NumRigheContoPadre.ContainsKey((Riga.Contropartita & "").Trim) Then
                            ' The same count-minus-one rule as in the check applies here, keyed by
                            ' the record's Contropartita. A bad count throws, which rolls back any
                            ' deletes already made.
                            NumRigheContoPadre.Add((Riga.Contropartita & "").Trim, Integer.Parse((Request("n_popupconto_" & (Riga.Contropartita & "").Trim) & "").Trim) - 1)
                        End If

                        If Not FunzioniFattureVendita.EliminaCoAnFattura(DBWeb, Trans, Riga.Chiave) Then
                            Throw New Exception("er_EliminaCoAnFattura_" & Riga.Chiave)
                        End If
                    End If
                Next
            End If

            Dim ListaValori As New Dictionary(Of String, Decimal)
            Dim TotaleImporto As Decimal = 0
            Dim NumRiga As Integer = 0
            Dim StrContoPadre As String = ""
            Dim StrCentrodicosto As String = ""
            Dim StrVocecosto As String = ""

            For Each Dato As KeyValuePair(Of String, Integer) In NumRigheContoPadre
                For NumRiga = 0 To Dato.Value
                    TotaleImporto = 0
                    ' cdc_ and vdc_ are taken as posted, empty values included, so an amount
                    ' without them yields a key such as "A;;".
                    StrCentrodicosto = (Request("cdc_" & (Dato.Key & "").Trim & "_" & NumRiga.ToString) & "").Trim
                    StrVocecosto = (Request("vdc_" & (Dato.Key & "").Trim & "_" & NumRiga.ToString) & "").Trim
                    If (Request("val_" & (Dato.Key & "").Trim & "_" & NumRiga.ToString) & "").Trim <> "" Then
                        TotaleImporto = Decimal.Parse((Request("val_" & (Dato.Key & "").Trim & "_" & NumRiga.ToString) & "").Trim.Replace(",", "."), FormatoDecimali)

                        If TotaleImporto <> 0 Then
                            ' Rows that share account, cdc_ and vdc_ merge. Two rows of A, C1, V1
                            ' with amounts 30 and 20 give one entry "A;C1;V1" = 50. Zero and empty
                            ' amounts add no entry.
                            If ListaValori.ContainsKey((Dato.Key & "").Trim & ";" & StrCentrodicosto & ";" & StrVocecosto) Then
                                ListaValori((Dato.Key & "").Trim & ";" & StrCentrodicosto & ";" & StrVocecosto) += TotaleImporto
                            Else
                                ListaValori.Add((Dato.Key & "").Trim & ";" & StrCentrodicosto & ";" & StrVocecosto, TotaleImporto)
                            End If
                        End If
                    End If
                Next
            Next

            If Not FunzioniFattureVendita.SuddividiVociCoan(DBWeb, Trans, Fattura, ListaValori) Then
                Throw New Exception("er_SuddividiVociCoan_Kfatt_" & Fattura.Chiave)
            End If

            ' The commit happens before navigation, so the ok message is shown only for data that
            ' was actually stored.
            Trans.Commit()
            DBWeb.Close()
            VaiSchedaFattura("ok_modificadaticont")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' Trans is still Nothing when the failure happened before BeginTransaction, for
            ' example in Open.
            If Not Trans Is Nothing Then
                Trans.Rollback()
            End If

            VaiSchedaFattura("er_modificadaticont")
        Finally
            If DBWeb.State <> ConnectionState.Closed Then
                DBWeb.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Checks the posted rateorisconto rows against the invoice's cost accounts. Returns "" when
    ''' every row in use passes, or the at_ key of the first failing rule with NumRigaEr set to that
    ''' row's number. NumRigaEr is not reset, so read it only when the result is non-empty.
    ''' </summary>
    Private Function ControllaDatiRateoRisconto(ByRef NumRigaEr As Integer) As String

        Dim DBWeb As New System.Data.Odbc.OdbcConnection
        Try
            DBWeb.ConnectionString = Login.DBAziendaString
            DBWeb.Open()

            Dim Contatore As Integer = 0

            ' Without a row count there is nothing to check, so the whole check fails.
            If (Request("ncontixratris") & "").Trim = "" Then
                Return "at_righerateo"
            Else
                Contatore = Integer.Parse((Request("ncontixratris") & "").Trim)
            End If

            Dim ContoPadre As New PWKernel.FunzioniAnagraficheCoge.Conto
            Dim ListaCosti As New ArrayList
            Dim ContiContoPadre As New Dictionary(Of String, PWKernel.FunzioniAnagraficheCoge.Conto)

            Dim ListaRighe As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBWeb, Request("chiavefattura"), "", False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna, "", "")

            ' Collects the distinct trimmed product accounts of invoice rows whose account section
            ' is Costi, skipping SpeseAccessorieCMR rows and rows with no account. ContiContoPadre
            ' caches each account by its code, so an account that repeats is looked up once.
            For Each Riga As PWKernel.FunzioniFattureVendita.RigaFattura In ListaRighe
                If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.SpeseAccessorieCMR AndAlso Not (Riga.ContoProdotto & "").Trim = "" Then
                    If Not ContiContoPadre.ContainsKey((Riga.ContoProdotto & "").Trim) Then
                        ContoPadre = FunzioniAnagraficheCoge.RecuperaConto(DBWeb, (Riga.ContoProdotto & "").Trim, False)
                        ' An empty Codice means the account was not found, and the throw ends in
                        ' er_ControllaDatiRateoRisconto.
                        If (ContoPadre.Codice & "").Trim = "" Then
                            Throw New Exception("er_RecuperaConto_" & (Riga.ContoProdotto & "").Trim)
                        End If

                        ContiContoPadre.Add((ContoPadre.Codice & "").Trim, ContoPadre)
                    Else
                        ContoPadre = ContiContoPadre((Riga.ContoProdotto & "").Trim)
                    End If

                    If ContoPadre.SezConto = PWKernel.FunzioniAnagraficheCoge.SezConto.Costi Then
                        If Not ListaCosti.Contains((Riga.ContoProdotto & "").Trim) Then
                            ListaCosti.Add((Riga.ContoProdotto & "").Trim)
                        End If
                    End If
                End If
            Next

            ' These rows are numbered from 1, unlike the zero-based split rows.
            For NumRiga As Integer = 1 To Contatore
                ' Rows whose rateorisconto_ value is empty or -1 are not in use and are skipped.
                If (Request("rateorisconto_" & NumRiga.ToString) & "").Trim = "" OrElse (Request("rateorisconto_" & NumRiga.ToString) & "").Trim = -1 Then
                    Continue For
                End If

                ' Set before the checks, so a failing return points the caller to this row.
                NumRigaEr = NumRiga
                If (Request("conto_" & NumRiga.ToString) & "").Trim = "" Then
                    Return "at_conto_ratris"
                Else
                    ' The posted account must be one of the invoice's cost accounts gathered
                    ' above, matched after trimming.
                    If Not ListaCosti.Contains((Request("conto_" & NumRiga.ToString) & "").Trim) Then
                        Return "at_nocontofatt_ratris"
                    End If
                End If

                If (Request("datacompini_" & NumRiga.ToString) & "").Trim = "" OrElse ((Request("datacompini_" & NumRiga.ToString) & "").Trim <> "" AndAlso Not Utility.IsDate((Request("datacompini_" & NumRiga.ToString) & "").Trim)) Then
                    Return "at_datacompini_ratris"
                End If

                If (Request("datacompfine_" & NumRiga.ToString) & "").Trim = "" OrElse ((Request("datacompfine_" & NumRiga.ToString) & "").Trim <> "" AndAlso Not Utility.IsDate((Request("datacompfine_" & NumRiga.ToString) & "").Trim)) Then
                    Return "at_datacompfine_ratris"
                End If

                ' Both values are compared as integers, so a start greater than the end fails. A
                ' value that passes IsDate but is not a plain integer makes Integer.Parse throw,
                ' which gives er_ControllaDatiRateoRisconto.
                If Integer.Parse((Request("datacompini_" & NumRiga.ToString) & "").Trim) > Integer.Parse((Request("datacompfine_" & NumRiga.ToString) & "").Trim) Then
                    Return "at_datainimag_ratris"
                End If

                If (Request("importo_" & NumRiga.ToString) & "").Trim = "" Then
                    Return "at_importo_ratris"
                Else
                    ' Empty and zero amounts both give at_importo_ratris; the sign is not checked.
                    Dim NumImporto As Decimal = Decimal.Parse(Request("importo_" & NumRiga.ToString).Replace(",", "."), FormatoDecimali)
                    If NumImporto = 0 Then
                        Return "at_importo_ratris"
                    End If
                End If

            Next

            DBWeb.Close()
            Return ""

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiRateoRisconto"
        Finally
            If DBWeb.State <> ConnectionState.Closed Then
                DBWeb.Close()
            End If
        End Try

    End Function

End Class
