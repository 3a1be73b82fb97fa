' Loads one company's marketplace invoice settings and checks incoming supplier invoices against
' them. CaricaConfigurazioniMKT fills the notification settings from a parameter dictionary. It
' then reads generic codes, banks per currency and cost-centre mappings from three tables, keeping
' rows that have no company or the login's company and a blank STATO. MktInvoice.Validate trims
' the invoice tree in place, then checks required fields, lengths and codes against lookup tables
' and the loaded MKTConfigs, adding messages to the caller's error and warning lists.
' Configuration must therefore load successfully before validation runs, and the Copy methods can
' pass each string through the utility's ValidateString before saving.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniFattureFornitore

    ''' <summary>
    ''' Holds one company's marketplace settings. The fields stay Nothing until
    ''' CaricaConfigurazioniMKT runs, and Validate reads Generiche and CentriDiCosto directly, so a
    ''' successful load must come first.
    ''' </summary>
    Public Class MKTConfigs

        Public Generiche As MKTConfigs_Generica
        Public Notifiche As MKTConfigs_Notifiche
        ''' <summary>
        ''' Maps a currency code (VALUTA) to a bank code (BANCA). The first row read for a currency
        ''' wins and later duplicates are ignored.
        ''' </summary>
        Public Banche As Dictionary(Of String, String)
        ''' <summary>
        ''' Maps a marketplace cost-centre code (CODICEMKT) to the internal code (CODICE). Validate
        ''' accepts a row's CostCenter only when it is a key here.
        ''' </summary>
        Public CentriDiCosto As Dictionary(Of String, String)

        ''' <summary>
        ''' Returns True once all three tables are read. A Nothing cursor or any exception is logged
        ''' and returns False, and fields already assigned stay as they are: for example, Notifiche
        ''' can be filled while Banche is still Nothing.
        ''' </summary>
        Public Function CaricaConfigurazioniMKT(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal ListaParametriFatFor As Dictionary(Of String, String)) As Boolean
            Dim utility As New TelnoVan.TelnoVan(Login)
            Try
                'carica le notifiche
                Notifiche = New MKTConfigs_Notifiche()
                ' Notifiche comes from the parameter dictionary rather than the database, so it is
                ' filled even when a later query fails.
                Notifiche.ImpostaValori(ListaParametriFatFor)

                'legge anagrafica
                Dim StringaSQL As String = "SELECT * FROM pw_conf_mktplt WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & (Login.Azienda & "").Replace("'", "''") & "') AND (STATO IS NULL OR STATO = '')"
                Dim Cursore As IEnumerator(Of DataRow) = utility.GetIEnumerator(DBData, StringaSQL)
                ' A Nothing cursor becomes an exception so the catch block logs the failing query
                ' text and the method returns False.
                If Cursore Is Nothing Then
                    Throw New Exception("er_GetIEnumerator " & StringaSQL)
                End If
                ' A new Generica on each load means any code missing from the table falls back to
                ' its getter default instead of keeping a value from an earlier load.
                Generiche = New MKTConfigs_Generica
                ' ImpostaValore simply overwrites, so when a shared row and a company row share a
                ' CODICE the one read last wins. The query has no ORDER BY, so that order depends
                ' on the database.
                Do While Cursore.MoveNext = True
                    Dim Valore As String = CStr(Cursore.Current("VALORE"))
                    'traduzione lunghezza partita IVA
                    If Cursore.Current("CODICE") = "LUNGMINPARTITAIVA" Then
                        Dim IntValore As Integer = 0
                        If Not Integer.TryParse(Valore, IntValore) Then
                            IntValore = 0
                        End If
                        Generiche.ImpostaValore(CStr(Cursore.Current("CODICE")), CStr(IntValore))
                    Else
                        Generiche.ImpostaValore(CStr(Cursore.Current("CODICE")), Valore)
                    End If
                Loop
                'legge le banche
                StringaSQL = "SELECT * FROM pw_conf_mktplt_bank WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & (Login.Azienda & "").Replace("'", "''") & "') AND (STATO IS NULL OR STATO = '')"
                Cursore = utility.GetIEnumerator(DBData, StringaSQL)
                If Cursore Is Nothing Then
                    Throw New Exception("er_GetIEnumerator " & StringaSQL)
                End If
                Banche = New Dictionary(Of String, String)
                Do While Cursore.MoveNext = True
                    ' Only the first bank per currency is kept, so a duplicate currency does not
                    ' make Add throw.
                    If Banche.ContainsKey(CStr(Cursore.Current("VALUTA"))) = False Then
                        Banche.Add(Cursore.Current("VALUTA"), Cursore.Current("BANCA"))
                    End If
                Loop
                'legge i centri di costo mappati verso marketplace
                StringaSQL = "SELECT * FROM an_coan_ccost WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & (Login.Azienda & "").Replace("'", "''") & "') AND (STATO IS NULL OR STATO = '')"
                ' Keeps only cost centres mapped to the marketplace. A NULL CODICEMKT is also left
                ' out, because comparing NULL with '' is not true in SQL.
                StringaSQL = StringaSQL & " AND CODICEMKT <> ''"
                Cursore = utility.GetIEnumerator(DBData, StringaSQL)
                If Cursore Is Nothing Then
                    Throw New Exception("er_GetIEnumerator " & StringaSQL)
                End If
                CentriDiCosto = New Dictionary(Of String, String)
                Do While Cursore.MoveNext = True
                    ' The first internal code per marketplace code wins, so duplicates do not make
                    ' Add throw.
                    If CentriDiCosto.ContainsKey(Cursore.Current("CODICEMKT")) = False Then
                        CentriDiCosto.Add(Cursore.Current("CODICEMKT"), Cursore.Current("CODICE"))
                    End If
                Loop

                Return True
            Catch ex As Exception
                utility.LogRecord(ex, Login.Utente)
                Return False
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Holds the retry limit and the users to notify, both taken from the supplier-invoice
    ''' parameter dictionary rather than the database.
    ''' </summary>
    Public Class MKTConfigs_Notifiche
        Public MaxTentativi As Integer
        Public UtentiNotifica As String

        ''' <summary>
        ''' MaxTentativi is reset to 3 on each call and replaced only by a positive integer: "5"
        ''' gives 5, while "0", "-2" or "x" give 3. UtentiNotifica keeps its previous value when the
        ''' key is missing or blank, and the dictionary itself must not be Nothing.
        ''' </summary>
        Public Sub ImpostaValori(ByVal ListaParametriFatFor As Dictionary(Of String, String))
            Dim Valore As Integer = 0
            MaxTentativi = 3
            'MaxTentativi
            If ListaParametriFatFor.ContainsKey("WS_MAXTENTATIVI") AndAlso Integer.TryParse(ListaParametriFatFor("WS_MAXTENTATIVI"), Valore) AndAlso Valore > 0 Then
                MaxTentativi = Valore
            End If
            'UtentiNotifica
            If ListaParametriFatFor.ContainsKey("WS_UTENTINOTIFICA") AndAlso (ListaParametriFatFor("WS_UTENTINOTIFICA") & "").Trim() <> "" Then
                UtentiNotifica = (ListaParametriFatFor("WS_UTENTINOTIFICA") & "").Trim()
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Each getter returns a fixed default while its backing value is empty, so a code missing from
    ''' the configuration table still yields a value. The setters store whatever they receive.
    ''' </summary>
    Public Class MKTConfigs_Generica
        Private _CausaleFattura As String
        Private _CausaleNotaCredito As String
        Private _CodiceIva As String
        Private _CodProdotto As String
        Private _ModPagamento As String
        Private _TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo
        Private _VoceDiCosto As String
        Private _CaratteriMiminiPartitaIva As Integer

        Public Property CausaleFattura As String
            Get
                Return If(String.IsNullOrEmpty(_CausaleFattura), "AC2", _CausaleFattura)
            End Get
            Set(value As String)
                _CausaleFattura = value
            End Set
        End Property
        Public Property CausaleNotaCredito As String
            Get
                Return If(String.IsNullOrEmpty(_CausaleNotaCredito), "U2", _CausaleNotaCredito)
            End Get
            Set(value As String)
                _CausaleNotaCredito = value
            End Set
        End Property
        Public Property CodiceIva As String
            Get
                Return If(String.IsNullOrEmpty(_CodiceIva), "999", _CodiceIva)
            End Get
            Set(value As String)
                _CodiceIva = value
            End Set
        End Property
        Public Property CodProdotto As String
            Get
                Return If(String.IsNullOrEmpty(_CodProdotto), "S0115", _CodProdotto)
            End Get
            Set(value As String)
                _CodProdotto = value
            End Set
        End Property
        Public Property ModPagamento As String
            Get
                Return If(String.IsNullOrEmpty(_ModPagamento), "BB00", _ModPagamento)
            End Get
            Set(value As String)
                _ModPagamento = value
            End Set
        End Property
        ''' <summary>
        ''' Exposes the enum field as a string. The setter stores the value only when it parses as
        ''' an integer and stores 1 otherwise, and the getter reads 0 as 1. For example "abc" gives
        ''' "1", "0" is stored as 0 but read as "1", and "3" reads "3".
        ''' </summary>
        Public Property TipoRiga As String
            Get
                Return If(_TipoRiga = 0, 1, _TipoRiga)
            End Get
            Set(value As String)
                Dim IntValore As Integer = 0
                If Integer.TryParse(value, IntValore) Then
                    _TipoRiga = value
                Else
                    _TipoRiga = 1
                End If
            End Set
        End Property
        Public Property VoceDiCosto As String
            Get
                Return If(String.IsNullOrEmpty(_VoceDiCosto), "MKT", _VoceDiCosto)
            End Get
            Set(value As String)
                _VoceDiCosto = value
            End Set
        End Property
        ''' <summary>
        ''' Zero or a negative value reads as 5, so a non-numeric setting (stored as 0 by the
        ''' loader) still enforces a minimum of 5 characters.
        ''' </summary>
        Public Property CaratteriMiminiPartitaIva As Integer
            Get
                Return If(_CaratteriMiminiPartitaIva <= 0, 5, _CaratteriMiminiPartitaIva)
            End Get
            Set(value As Integer)
                _CaratteriMiminiPartitaIva = value
            End Set
        End Property

        ''' <summary>
        ''' Matches the code case-insensitively and ignores unknown codes; Codice must not be
        ''' Nothing. LUNGMINPARTITAIVA uses Integer.Parse and throws on non-numeric text, which the
        ''' loader prevents by normalising it first.
        ''' </summary>
        Public Sub ImpostaValore(ByVal Codice As String, ByVal Valore As String)
            Select Case Codice.ToUpper()
                Case "CAUSALEFATT"
                    CausaleFattura = Valore
                Case "CAUSALENC"
                    CausaleNotaCredito = Valore
                Case "CODICEIVA"
                    CodiceIva = Valore
                Case "CODPRODOTTO"
                    CodProdotto = Valore
                Case "MODPAGAMENTO"
                    ModPagamento = Valore
                Case "TIPORIGA"
                    TipoRiga = Valore
                Case "VOCEDICOSTO"
                    VoceDiCosto = Valore
                Case "LUNGMINPARTITAIVA"
                    CaratteriMiminiPartitaIva = Integer.Parse(Valore)
            End Select
        End Sub
    End Class

    ''' <summary>
    ''' A marketplace invoice as received. Dates are Integers, and Validate checks them by passing
    ''' their string form to Utility.IsDate.
    ''' </summary>
    Public Class MktInvoice

        Public DocumentID As String
        Public Number As String
        Public [Date] As Integer
        Public Causal As String
        Public Supplier As MktInvoiceElement
        Public Currency As String
        Public ExpenseDate As Integer
        Public ExpertDate As Integer
        Public ActivityName As String
        Public PaymentDueDate As Integer
        Public Bank As MktInvoiceBank
        Public Rows As List(Of MktInvoiceRow)
        Public DocumentDate As Integer
        Public Document As String

        ''' <summary>
        ''' RetVal is this same instance, so Supplier, Bank and Rows are replaced on it by their
        ''' copies and the instance itself is returned. All three must be non-Nothing when this is
        ''' called.
        ''' </summary>
        Public Function Copy(ByVal Utility As TelnoVan.TelnoVan, ByVal ForDBSave As Boolean) As MktInvoice
            Dim RetVal As MktInvoice = Me
            RetVal.Supplier = RetVal.Supplier.Copy(Utility, ForDBSave)
            RetVal.Bank = RetVal.Bank.Copy(Utility, ForDBSave)
            RetVal.Rows = RetVal.Rows.Select(Function(r) r.Copy(Utility, ForDBSave)).ToList()
            Return RetVal
        End Function

        ''' <summary>
        ''' Gives the configured value that a row field must equal. Its result is an Object, so the
        ''' row checks compare it late-bound, and an unmatched enum value returns Nothing.
        ''' </summary>
        Private Function Validate_GetDefaultValue(ByVal ConfMKT As MKTConfigs, ByVal valore As ValoreDefault) As Object
            Select Case valore
                Case ValoreDefault.Causale : Return ConfMKT.Generiche.CausaleFattura
                Case ValoreDefault.CodiceProdotto : Return ConfMKT.Generiche.CodProdotto
                Case ValoreDefault.TipoRiga : Return ConfMKT.Generiche.TipoRiga
                Case ValoreDefault.CodiceIVA : Return ConfMKT.Generiche.CodiceIva
                Case ValoreDefault.VoceDiCosto : Return ConfMKT.Generiche.VoceDiCosto
            End Select
            Return Nothing
        End Function

        Private Enum ValoreDefault
            Causale
            CodiceProdotto
            TipoRiga
            CodiceIVA
            VoceDiCosto
        End Enum

        ''' <summary>
        ''' Trims in place with ?. so Nothing values stay Nothing. Rows is rebuilt as a new list
        ''' holding the same row objects, each trimmed.
        ''' </summary>
        Private Sub Trim()
            DocumentID = DocumentID?.Trim()
            Number = Number?.Trim()
            Causal = Causal?.Trim()
            Currency = Currency?.Trim()
            ActivityName = ActivityName?.Trim()
            Document = Document?.Trim()
            Supplier?.Trim()
            Bank?.Trim()
            Rows = Rows?.Select(Function(r)
                                   r.Trim()
                                   Return r
                               End Function).ToList()
        End Sub

        Public Sub Validate(ByVal Login As StrutturaLogin, ByRef DBData As OdbcConnection, ByVal Utility As TelnoVan.TelnoVan, ByRef errors As List(Of String), ByRef warnings As List(Of String), ByVal HashNazioni As Dictionary(Of String, FunzioniAnagrafiche.Nazione), ByVal ConfMKT As MKTConfigs)
            ' Trimming happens in place and before any null check. A field, Supplier,
            ' Supplier.Address, Bank or Rows left Nothing stays Nothing, so the "not set" and
            ' "cannot be null" errors below report it.
            Trim()
            ' Checks never stop early; every failure is added to errors, so one call reports every
            ' problem in the invoice.
            If String.IsNullOrEmpty(DocumentID) Then errors.Add("Document ID not set")

            If String.IsNullOrEmpty(Number) Then
                errors.Add("Invoice Number not set")
            ElseIf (Number & "").Trim().Length > 30 Then
                errors.Add("The invoice number can be a maximum of 30 characters")
            End If

            ' [Date] is an Integer, so = Nothing means 0: a zero date is reported as not set, and
            ' any other value goes to IsDate.
            If [Date] = Nothing Then
                errors.Add("Invoice date not set")
            ElseIf Utility.IsDate(CStr([Date])) = False Then
                errors.Add("Invoice date not valid")
            End If

            If String.IsNullOrEmpty(Currency) Then
                errors.Add("Invoice currency not set")
            Else
                ' A currency is valid when at least one an_nazioni row has it as CODICEVALUTA. A
                ' DBNull or zero count adds the error, and the value is passed through
                ' ValidateString before it is placed in the query.
                Dim QueryStr As String = "SELECT COUNT(*) FROM an_nazioni WHERE CODICEVALUTA = '" & Utility.ValidateString(Currency & "", TelnoVan.TelnoVan.MatchType.Inizio) & "'"
                Dim Comando As OdbcCommand = New OdbcCommand(QueryStr, DBData)
                Dim Risultato As Object = Comando.ExecuteScalar()
                If Risultato Is DBNull.Value OrElse Risultato = 0 Then
                    errors.Add("Invoince currency not valid")
                End If
            End If

            ' These three dates have no "not set" branch, so 0 goes straight to IsDate.
            If Utility.IsDate(CStr(ExpenseDate)) = False Then errors.Add("Invoice expense date not valid")
            If Utility.IsDate(CStr(ExpertDate)) = False Then errors.Add("Invoice expert date not valid")
            If Utility.IsDate(CStr(PaymentDueDate)) = False Then errors.Add("Invoice payment due date not valid")
            ' The PDF link is optional and is checked only when present, in which case it must be
            ' an absolute URI.
            If Not String.IsNullOrEmpty(Document) AndAlso Not System.Uri.IsWellFormedUriString(Document, UriKind.Absolute) Then errors.Add("Invoice PDF url not valid")

            ' Starts as an empty Nazione and is replaced only when Supplier.Nation is a known key,
            ' so IsPartitaIva receives the default Codice for an unknown or missing nation.
            Dim objSupplierNation As New FunzioniAnagrafiche.Nazione
            If Supplier Is Nothing Then
                errors.Add("Supplier cannot be null")
            Else
                If String.IsNullOrEmpty(Supplier.Nation) Then
                    errors.Add("Supplier nation not set")
                ElseIf Not HashNazioni.ContainsKey(Supplier.Nation) Then
                    errors.Add("Supplier nation not valid")
                End If
                ' This runs even when Nation is not set, and & "" keeps a Nothing key out of
                ' ContainsKey, which would throw on it.
                If HashNazioni.ContainsKey(Supplier.Nation & "") Then
                    objSupplierNation = HashNazioni.Item(Supplier.Nation)
                End If
                If String.IsNullOrEmpty(Supplier.PersonType) Then
                    errors.Add("Supplier person type not set")
                Else
                    Dim QueryStr As String = "SELECT COUNT(*) FROM an_enti_pfg WHERE CODICE = '" & Utility.ValidateString(Supplier.PersonType & "", TelnoVan.TelnoVan.MatchType.Inizio) & "'"
                    Dim Comando As OdbcCommand = New OdbcCommand(QueryStr, DBData)
                    Dim Risultato As Object = Comando.ExecuteScalar()
                    If Risultato Is DBNull.Value OrElse Risultato = 0 Then
                        errors.Add("Supplier person type not valid")
                    End If
                End If
                If String.IsNullOrEmpty([Supplier].VATCode) Then
                    errors.Add("Supplier VAT Code not set")
                ElseIf [Supplier].VATCode.Trim().Length < ConfMKT.Generiche.CaratteriMiminiPartitaIva Then
                    errors.Add("Supplier VAT Code not valid")
                Else
                    ' The downgrade happens after the person-type check above, so the forced "F"
                    ' is not looked up in an_enti_pfg. It adds only a warning, not an error.
                    If Not Utility.IsPartitaIva(DBData, [Supplier].VATCode, objSupplierNation.Codice) Then
                        ' la partita iva non è verificata quindi considero il codice fiscale e forzo persona fisica
                        [Supplier].PersonType = "F"
                        [Supplier].FiscalCode = [Supplier].VATCode
                        [Supplier].VATCode = ""
                        warnings.Add("Fornitore registrato con Codice Fiscale non verificato")
                    End If
                End If
                If String.IsNullOrEmpty([Supplier].BusinessName) Then
                    errors.Add("Supplier business name not set")
                End If
                ' These length checks run after the possible move above. A moved code longer than
                ' 20 characters is reported as fiscal code too long, and the now-empty VATCode
                ' passes.
                If (Supplier.BusinessName & "").Trim().Length > 255 Then
                    errors.Add("Supplier business name too long")
                End If
                If (Supplier.VATCode & "").Trim().Length > 20 Then
                    errors.Add("Supplier VAT code too long")
                End If
                If (Supplier.FiscalCode & "").Trim().Length > 20 Then
                    errors.Add("Supplier fiscal code too long")
                End If
                If String.IsNullOrEmpty(Supplier.Currency) Then
                    errors.Add("Supplier currency not set")
                Else
                    Dim QueryStr As String = "SELECT COUNT(*) FROM an_nazioni WHERE CODICEVALUTA = '" & Utility.ValidateString(Supplier.Currency & "", TelnoVan.TelnoVan.MatchType.Inizio) & "'"
                    Dim Comando As OdbcCommand = New OdbcCommand(QueryStr, DBData)
                    Dim Risultato As Object = Comando.ExecuteScalar()
                    If Risultato Is DBNull.Value OrElse Risultato = 0 Then
                        errors.Add("Supplier currency not valid")
                    End If
                End If
                ' Address, Number, City and Province have length limits; Zip is not checked here.
                If Supplier.Address Is Nothing Then
                    errors.Add("Supplier address cannot be null")
                Else
                    If String.IsNullOrEmpty(Supplier.Address.[Address]) Then
                        errors.Add("Supplier address not set")
                    End If
                    If (Supplier.Address.Address & "").Trim().Length > 100 Then
                        errors.Add("Supplier address too long")
                    End If
                    If (Supplier.Address.Number & "").Trim().Length > 20 Then
                        errors.Add("Supplier address number too long")
                    End If
                    If (Supplier.Address.City & "").Trim().Length > 50 Then
                        errors.Add("Supplier address city too long")
                    End If
                    If (Supplier.Address.Province & "").Trim().Length > 20 Then
                        errors.Add("Supplier address province too long")
                    End If
                    If String.IsNullOrEmpty(Supplier.Address.Nation) Then
                        errors.Add("Supplier address nation not set")
                    ElseIf Not HashNazioni.ContainsKey(Supplier.Address.Nation) Then
                        errors.Add("Supplier address nation not valid")
                    End If
                    If Not String.IsNullOrEmpty([Supplier].Address.Province) Then
                        Dim objNazione As New FunzioniAnagrafiche.Nazione
                        ' The lookup uses Supplier.Nation, not Address.Nation. TryGetValue means
                        ' an unknown nation simply skips the province check.
                        If HashNazioni.TryGetValue([Supplier].Nation & "", objNazione) AndAlso objNazione.Codice = 82 Then
                            'Se nazione italiana
                            Dim QueryStr As String = "SELECT COUNT(*) FROM an_province WHERE CODICE = '" & Utility.ValidateString(Supplier.Address.Province & "", TelnoVan.TelnoVan.MatchType.Inizio) & "'"
                            Dim Comando As OdbcCommand = New OdbcCommand(QueryStr, DBData)
                            Dim Risultato As Object = Comando.ExecuteScalar()
                            If Risultato Is DBNull.Value OrElse Risultato = 0 Then
                                errors.Add("Supplier address province not valid")
                            End If
                        End If
                    End If
                End If
            End If

            ' Each bank field is reported on its own, with limits of 255, 50 and 11 characters
            ' after trimming.
            If Bank Is Nothing Then
                errors.Add("Bank cannot be null")
            Else
                If String.IsNullOrEmpty(Bank.BankName) Then
                    errors.Add("Bank name not set")
                End If
                If (Bank.BankName & "").Trim().Length > 255 Then
                    errors.Add("Bank name too long")
                End If
                If String.IsNullOrEmpty([Bank].IBAN) Then
                    errors.Add("IBAN not set")
                End If
                If ([Bank].IBAN & "").Trim().Length > 50 Then
                    errors.Add("IBAN too long")
                End If
                If String.IsNullOrEmpty(Bank.SwiftCode) Then
                    errors.Add("Swift code not set")
                End If
                If ([Bank].SwiftCode & "").Trim().Length > 11 Then
                    errors.Add("Swift code too long")
                End If
            End If

            If Rows Is Nothing Then
                errors.Add("Rows cannot be null")
            ElseIf Rows.Count = 0 Then
                errors.Add("Document without rows")
            Else
                ' Counting starts at 1, so messages read "Row 1: ...".
                Dim i As Integer = 0

                For Each row As MktInvoiceRow In Rows
                    i += 1
                    Dim prefix As String = "Row " & i

                    If String.IsNullOrEmpty(row.ProductCode) Then
                        errors.Add(prefix & ": product code not set")
                    ElseIf row.ProductCode <> Validate_GetDefaultValue(ConfMKT, ValoreDefault.CodiceProdotto) Then
                        errors.Add(prefix & ": invalid product code")
                    End If

                    If (row.ProductDesc & "").Trim().Length > 255 Then
                        errors.Add(prefix & ": product description too long")
                    End If

                    If String.IsNullOrEmpty(row.RowType) Then
                        errors.Add(prefix & ": row type not set")
                    ElseIf row.RowType <> Validate_GetDefaultValue(ConfMKT, ValoreDefault.TipoRiga) Then
                        errors.Add(prefix & ": invalid row type")
                    End If
                    ' Zero and negative quantities are both rejected.
                    If row.Quantity <= 0 Then errors.Add(prefix & ": quantity should be greater than zero")

                    ' Either Price or CreditNote must be positive: Price 0 with CreditNote 10
                    ' passes, and both at 0 add the error.
                    If row.Price <= 0 AndAlso row.CreditNote <= 0 Then errors.Add(prefix & ": row price not set")
                    If String.IsNullOrEmpty(row.VATCode) Then
                        errors.Add(prefix & ": VAT code not set")
                    ElseIf row.VATCode <> Validate_GetDefaultValue(ConfMKT, ValoreDefault.CodiceIVA) Then
                        errors.Add(prefix & ": invalid VAT code")
                    End If
                    If String.IsNullOrEmpty(row.CostCenter) Then
                        errors.Add(prefix & ": cost center not set")
                    ElseIf ConfMKT.CentriDiCosto.ContainsKey(row.CostCenter) = False Then
                        errors.Add(prefix & ": invalid cost center")
                    End If
                    If String.IsNullOrEmpty(row.CostItem) Then
                        errors.Add(prefix & ": cost item not set")
                    ElseIf row.CostItem <> Validate_GetDefaultValue(ConfMKT, ValoreDefault.VoceDiCosto) Then
                        errors.Add(prefix & ": invalid cost item")
                    End If

                Next

            End If
        End Sub

    End Class

    ''' <summary>
    ''' The supplier part of an invoice; MktInvoice.Trim and Validate read and, for the VAT
    ''' downgrade, modify its fields.
    ''' </summary>
    Public Class MktInvoiceElement

        Public BusinessName As String
        Public VATCode As String
        Public FiscalCode As String
        Public PersonType As String
        Public Nation As String
        Public Currency As String
        Public Address As MktInvoiceAddress

        ''' <summary>
        ''' Returns a new instance. When ForDBSave is set, each string has Nothing turned into ""
        ''' and is then passed through ValidateString with Contenuto; otherwise the original
        ''' references are kept. Address.Copy is called directly, so Address must be set.
        ''' </summary>
        Public Function Copy(ByVal Utility As TelnoVan.TelnoVan, ByVal ForDBSave As Boolean) As MktInvoiceElement
            Dim RetVal As New MktInvoiceElement
            RetVal.BusinessName = If(ForDBSave, Utility.ValidateString(BusinessName & "", TelnoVan.TelnoVan.MatchType.Contenuto), BusinessName)
            RetVal.VATCode = If(ForDBSave, Utility.ValidateString(VATCode & "", TelnoVan.TelnoVan.MatchType.Contenuto), VATCode)
            RetVal.FiscalCode = If(ForDBSave, Utility.ValidateString(FiscalCode & "", TelnoVan.TelnoVan.MatchType.Contenuto), FiscalCode)
            RetVal.PersonType = If(ForDBSave, Utility.ValidateString(PersonType & "", TelnoVan.TelnoVan.MatchType.Contenuto), PersonType)
            RetVal.Nation = If(ForDBSave, Utility.ValidateString(Nation & "", TelnoVan.TelnoVan.MatchType.Contenuto), Nation)
            RetVal.Currency = If(ForDBSave, Utility.ValidateString(Currency & "", TelnoVan.TelnoVan.MatchType.Contenuto), Currency)
            RetVal.Address = Address.Copy(Utility, ForDBSave)
            Return RetVal
        End Function

        ''' <summary>
        ''' Called by MktInvoice.Trim before validation, and Address is trimmed only when present.
        ''' </summary>
        Protected Friend Sub Trim()
            BusinessName = BusinessName?.Trim()
            VATCode = VATCode?.Trim()
            FiscalCode = FiscalCode?.Trim()
            PersonType = PersonType?.Trim()
            Nation = Nation?.Trim()
            Currency = Currency?.Trim()
            Address?.Trim()
        End Sub

    End Class

    ''' <summary>
    ''' The supplier's postal address. Validate checks its field lengths and, for one nation code,
    ''' its province against an_province.
    ''' </summary>
    Public Class MktInvoiceAddress

        Public [Address] As String
        Public Number As String
        Public City As String
        Public Province As String
        Public Nation As String
        Public Zip As String

        ''' <summary>
        ''' Follows the same pattern as the supplier copy: with ForDBSave, each field, Zip included,
        ''' has Nothing turned into "" and is passed through ValidateString; otherwise the values
        ''' are copied as they are.
        ''' </summary>
        Public Function Copy(ByVal Utility As TelnoVan.TelnoVan, ByVal ForDBSave As Boolean) As MktInvoiceAddress
            Dim RetVal As New MktInvoiceAddress
            RetVal.[Address] = If(ForDBSave, Utility.ValidateString([Address] & "", TelnoVan.TelnoVan.MatchType.Contenuto), [Address])
            RetVal.Number = If(ForDBSave, Utility.ValidateString(Number & "", TelnoVan.TelnoVan.MatchType.Contenuto), Number)
            RetVal.City = If(ForDBSave, Utility.ValidateString(City & "", TelnoVan.TelnoVan.MatchType.Contenuto), City)
            RetVal.Province = If(ForDBSave, Utility.ValidateString(Province & "", TelnoVan.TelnoVan.MatchType.Contenuto), Province)
            RetVal.Nation = If(ForDBSave, Utility.ValidateString(Nation & "", TelnoVan.TelnoVan.MatchType.Contenuto), Nation)
            RetVal.Zip = If(ForDBSave, Utility.ValidateString(Zip & "", TelnoVan.TelnoVan.MatchType.Contenuto), Zip)
            Return RetVal
        End Function

        ''' <summary>
        ''' Called from the supplier's Trim, so Validate sees trimmed address values.
        ''' </summary>
        Protected Friend Sub Trim()
            Address = Address?.Trim()
            Number = Number?.Trim()
            City = City?.Trim()
            Province = Province?.Trim()
            Nation = Nation?.Trim()
            Zip = Zip?.Trim()
        End Sub

    End Class

    ''' <summary>
    ''' The bank details attached to an invoice; Validate requires all three fields and checks their
    ''' lengths.
    ''' </summary>
    Public Class MktInvoiceBank

        Public BankName As String
        Public IBAN As String
        Public SwiftCode As String

        ''' <summary>
        ''' Returns a new instance. With ForDBSave each field has Nothing turned into "" and is
        ''' passed through ValidateString; otherwise the original values are copied.
        ''' </summary>
        Public Function Copy(ByVal Utility As TelnoVan.TelnoVan, ByVal ForDBSave As Boolean) As MktInvoiceBank
            Dim RetVal As New MktInvoiceBank
            RetVal.BankName = If(ForDBSave, Utility.ValidateString(BankName & "", TelnoVan.TelnoVan.MatchType.Contenuto), BankName)
            RetVal.IBAN = If(ForDBSave, Utility.ValidateString(IBAN & "", TelnoVan.TelnoVan.MatchType.Contenuto), IBAN)
            RetVal.SwiftCode = If(ForDBSave, Utility.ValidateString(SwiftCode & "", TelnoVan.TelnoVan.MatchType.Contenuto), SwiftCode)

            Return RetVal
        End Function

        ''' <summary>
        ''' Trims in place, leaving Nothing fields as Nothing so Validate still reports them as not
        ''' set.
        ''' </summary>
        Protected Friend Sub Trim()
            BankName = BankName?.Trim()
            IBAN = IBAN?.Trim()
            SwiftCode = SwiftCode?.Trim()
        End Sub

    End Class

    Partial Public Class MktInvoiceRow

    End Class

End Class
