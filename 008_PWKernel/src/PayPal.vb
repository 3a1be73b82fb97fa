''' <summary>
''' Runs the PayPal Express Checkout NVP exchange for a cart. SetExpressCheckout registers the cart
''' and returns a redirect URL that carries a token. GetExpressCheckoutDetails reads back the custom
''' field stored under that token, and DoExpressCheckoutPayment completes the sale with the token
''' and a payer ID. Each public method builds a name=value string and passes it to HttpCall, which
''' adds the stored credentials and posts it. Each method then splits the decoded reply into a
''' dictionary and checks ACK. The constructor's credentials are the only state shared between
''' calls, and exceptions are caught and reported through the return value rather than thrown.
''' </summary>
Public Class PayPal
    ''' <summary>
    ''' One cart line, sent as indexed L_PAYMENTREQUEST_0_ parameters: DecrizioneCorta as NAME,
    ''' Codice as NUMBER, DescrizioneLunga as DESC, PrezzoUnitario as AMT and Quantita as QTY.
    ''' </summary>
    Structure Prodotto
        Public Codice As String
        Public DecrizioneCorta As String
        Public DescrizioneLunga As String
        Public Quantita As Integer
        Public PrezzoUnitario As Decimal
    End Structure

    ''' <summary>
    ''' Every request is posted to this endpoint, while Host is used only to build the buyer
    ''' redirect URL in SetExpressCheckout.
    ''' </summary>
    Dim IndirizzoFunzioniPayPal As String = "https://api-3t.paypal.com/nvp"

    Private Host As String = "www.paypal.com"
    ''' <summary>
    ''' These credentials are read only by HttpCall, which appends them to every request.
    ''' </summary>
    Private APIUsername As String
    Private APIPassword As String
    Private APISignature As String

    Sub New(ByVal APIUsernameValue As String, ByVal APIPasswordValue As String, ByVal APISignatureValue As String)
        APIUsername = APIUsernameValue
        APIPassword = APIPasswordValue
        APISignature = APISignatureValue
    End Sub

    ''' <summary>
    ''' SetExpressCheckoutMethod
    ''' </summary>
    ''' <param name="ReturnUrl">Url di ritorno su pagamento esito positivo</param>
    ''' <param name="CancelUrl">Url di ritorno su pagamento esito negativo</param>
    Function SetExpressCheckout(ByVal Utente As String, ByVal ArrayProdotti As ArrayList, ByVal Currency As String, ByVal _
    Iva As Decimal, ByVal Spedizione As Decimal, ByVal ReturnUrl As String, ByVal CancelUrl As String, ByVal Indirizzo As _
    String, ByVal TipoSpedizione As String, ByVal Pagamento As String, ByVal Logo As String) As String
        ' Returns the redirect URL when ACK is Success or SuccessWithWarning and a TOKEN is
        ' present, otherwise an empty string. Any exception also yields an empty string, for
        ' example an ArrayProdotti element that is not a Prodotto and fails the For Each cast.
        Try

            ' Both URLs are encoded here with the system default code page instead of through
            ' CodificaValore, and they are appended below without further encoding.
            ReturnUrl = System.Web.HttpUtility.UrlEncode(ReturnUrl, System.Text.Encoding.Default)
            CancelUrl = System.Web.HttpUtility.UrlEncode(CancelUrl, System.Text.Encoding.Default)

            'definisco l'oggetto parametri della chiamata API
            Dim Parametri As String = "METHOD=SetExpressCheckout"
                Parametri = Parametri & "&RETURNURL=" & ReturnUrl
                Parametri = Parametri & "&CANCELURL=" & CancelUrl
                Parametri = Parametri & "&PAYMENTREQUEST_0_PAYMENTACTION=Sale"
                Parametri = Parametri & "&PAYMENTREQUEST_0_CURRENCYCODE=" & CodificaValore(Currency)

                ' Line items are numbered from 0, and i supplies the suffix of each L_ parameter
                ' name.
                Dim i As Integer = 0
                Dim TotaleProdotto As Decimal = 0
                For Each elemento As Prodotto In ArrayProdotti
                    Parametri = Parametri & "&L_PAYMENTREQUEST_0_NAME" & i & "=" & CodificaValore(elemento.DecrizioneCorta)
                    Parametri = Parametri & "&L_PAYMENTREQUEST_0_NUMBER" & i & "=" & CodificaValore(elemento.Codice)
                    Parametri = Parametri & "&L_PAYMENTREQUEST_0_DESC" & i & "=" & CodificaValore(elemento.DescrizioneLunga)
                    ' Amounts are written with two decimals and a decimal point, whatever the
                    ' current culture, e.g. 1234.5 gives "1234.50".
                    Parametri = Parametri & "&L_PAYMENTREQUEST_0_AMT" & i & "=" & elemento.PrezzoUnitario.ToString("F2", System.Globalization.CultureInfo.InvariantCulture)
                    Parametri = Parametri & "&L_PAYMENTREQUEST_0_QTY" & i & "=" & elemento.Quantita.ToString

                    i += 1
                    ' Each unit price is rounded to cents before it is multiplied. For example, 2
                    ' × 12.50 plus 3 × 4.999 gives 25.00 + 3 × 5.00 = 40.00.
                    TotaleProdotto = TotaleProdotto + New Decimal(elemento.Quantita) * Math.Round(elemento.PrezzoUnitario, 2)
                Next

                ' ITEMAMT is the sum of the rounded line totals, while tax and shipping are sent
                ' as given, formatted to two decimals with a point.
                Parametri = Parametri & "&PAYMENTREQUEST_0_ITEMAMT=" & TotaleProdotto.ToString("F2", System.Globalization.CultureInfo.InvariantCulture)
                Parametri = Parametri & "&PAYMENTREQUEST_0_TAXAMT=" & Iva.ToString("F2", System.Globalization.CultureInfo.InvariantCulture)
                Parametri = Parametri & "&PAYMENTREQUEST_0_SHIPPINGAMT=" & Spedizione.ToString("F2", System.Globalization.CultureInfo.InvariantCulture)

                TotaleProdotto = Math.Round(TotaleProdotto, 2)
                ' The grand total is the item sum plus rounded tax and shipping. Continuing the
                ' example, 40.00 + 8.80 + 5.00 sends AMT=53.80.
                TotaleProdotto = TotaleProdotto + (Math.Round(Iva, 2) + Math.Round(Spedizione, 2))
                Parametri = Parametri & "&PAYMENTREQUEST_0_AMT=" & TotaleProdotto.ToString("F2", System.Globalization.CultureInfo.InvariantCulture)
                Parametri = Parametri & "&LOGOIMG=" & CodificaValore(Logo)
                ' Four values are packed into one field in the order Indirizzo, Pagamento,
                ' TipoSpedizione, Utente, joined by commas. GetExpressCheckoutDetails returns this
                ' string unchanged.
                Parametri = Parametri & "&PAYMENTREQUEST_0_CUSTOM=" & CodificaValore(Indirizzo & "," & Pagamento & "," & TipoSpedizione & "," & Utente)

                Dim response As String = HttpCall(Parametri)
                Dim DecodeUrlString As String = System.Web.HttpUtility.UrlDecode(response, System.Text.Encoding.Default)

                'archivio i singoli valori separati dal simbolo &
                Dim ResponseDictionary As New Dictionary(Of String, String)
                ' Each pair is split on "=", keeping only the first two pieces, and a piece with
                ' no "=" gets an empty value. A key that appears twice makes Add throw, which the
                ' Catch turns into an empty result.
                For Each i2 As String In DecodeUrlString.Split("&")
                    If i2.Split("=") IsNot Nothing AndAlso i2.Split("=").Count > 1 Then
                        ResponseDictionary.Add(i2.Split("=")(0), i2.Split("=")(1))
                    ElseIf i2.Split("=") IsNot Nothing AndAlso i2.Split("=").Count > 0 Then
                        ResponseDictionary.Add(i2.Split("=")(0), "")
                    End If
                Next

                'recupero il token dalla Dictionary
                Dim Token As String = ""
                If ResponseDictionary.ContainsKey("ACK") Then
                    ' ACK is compared in lower case, so the check ignores case, and appending ""
                    ' turns a Nothing value into an empty string before ToLower.
                    If (ResponseDictionary("ACK") & "").ToLower = "success" OrElse (ResponseDictionary("ACK") & "").ToLower = "successwithwarning" Then
                        If ResponseDictionary.ContainsKey("TOKEN") Then Token = ResponseDictionary("TOKEN")
                    End If
                End If

                If Token <> "" Then
                    ' The buyer is sent to this URL, and the same token is what
                    ' GetExpressCheckoutDetails and DoExpressCheckoutPayment take afterwards.
                    Return "https://" & Host & "/cgi-bin/webscr?cmd=_express-checkout&token=" & Token
                Else
                    Return ""
                End If

        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when ACK is Success or SuccessWithWarning, and False on any other reply or
    ''' exception.
    ''' </summary>
    Function GetExpressCheckoutDetails(ByVal Token As String, ByRef ElementiRitornati As String) As Boolean
        Try
            'definisco l'oggetto parametri della chiamata API
            Dim Parametri As String = "METHOD=GetExpressCheckoutDetails"
            Parametri = Parametri & "&TOKEN=" & CodificaValore(Token)

            Dim response As String = HttpCall(Parametri)
            Dim DecodeUrlString As String = System.Web.HttpUtility.UrlDecode(response, System.Text.Encoding.Default)

            'archivio i singoli valori separati dal simbolo &
            Dim ResponseDictionary As New Dictionary(Of String, String)
            For Each i2 As String In DecodeUrlString.Split("&")
                If i2.Split("=") IsNot Nothing AndAlso i2.Split("=").Count > 1 Then
                    ResponseDictionary.Add(i2.Split("=")(0), i2.Split("=")(1))
                ElseIf i2.Split("=") IsNot Nothing AndAlso i2.Split("=").Count > 0 Then
                    ResponseDictionary.Add(i2.Split("=")(0), "")
                End If
            Next

            ' ElementiRitornati is filled whenever the reply has a custom field, even if ACK
            ' reports failure. When the field is absent, the caller's value is left unchanged.
            If ResponseDictionary.ContainsKey("PAYMENTREQUEST_0_CUSTOM") Then ElementiRitornati = ResponseDictionary("PAYMENTREQUEST_0_CUSTOM")

            If ResponseDictionary.ContainsKey("ACK") Then
                If (ResponseDictionary("ACK") & "").ToLower = "success" OrElse (ResponseDictionary("ACK") & "").ToLower = "successwithwarning" Then
                    Return True
                End If
            End If

            Return False

        Catch ex As Exception
            Return False
        End Try
    End Function

    Function DoExpressCheckoutPayment(ByVal ArrayProdotti As ArrayList, ByVal Currency As String, ByVal Iva As Decimal,
    ByVal Spedizione As Decimal, ByVal Token As String, ByVal PayerID As String, ByVal Utente As String, ByVal Indirizzo _
    As String, ByVal TipoSpedizione As String, ByVal Pagamento As String, ByVal Logo As String) As String

        ' Sends the same cart, currency, tax, shipping and custom field as SetExpressCheckout,
        ' plus the token and PayerID. On a successful ACK it returns the transaction ID, and
        ' otherwise an empty string.
        Try
            'definisco l'oggetto parametri della chiamata API
            Dim Parametri As String = "METHOD=DoExpressCheckoutPayment"
            Parametri = Parametri & "&TOKEN=" & CodificaValore(Token)
            Parametri = Parametri & "&PAYMENTREQUEST_0_PAYMENTACTION=Sale"
            Parametri = Parametri & "&PAYERID=" & CodificaValore(PayerID)
            Parametri = Parametri & "&PAYMENTREQUEST_0_CURRENCYCODE=" & CodificaValore(Currency)

            Dim i As Integer = 0
            Dim TotaleProdotto As Decimal = 0
            For Each elemento As Prodotto In ArrayProdotti
                Parametri = Parametri & "&L_PAYMENTREQUEST_0_NAME" & i & "=" & CodificaValore(elemento.DecrizioneCorta)
                Parametri = Parametri & "&L_PAYMENTREQUEST_0_NUMBER" & i & "=" & CodificaValore(elemento.Codice)
                Parametri = Parametri & "&L_PAYMENTREQUEST_0_DESC" & i & "=" & CodificaValore(elemento.DescrizioneLunga)
                Parametri = Parametri & "&L_PAYMENTREQUEST_0_AMT" & i & "=" & elemento.PrezzoUnitario.ToString("F2", System.Globalization.CultureInfo.InvariantCulture)
                Parametri = Parametri & "&L_PAYMENTREQUEST_0_QTY" & i & "=" & elemento.Quantita.ToString

                i += 1
                ' The line total here uses the unrounded unit price, and rounding happens once on
                ' the sum below.
                TotaleProdotto = TotaleProdotto + New Decimal(elemento.Quantita) * elemento.PrezzoUnitario
            Next

            Parametri = Parametri & "&PAYMENTREQUEST_0_ITEMAMT=" & TotaleProdotto.ToString("F2", System.Globalization.CultureInfo.InvariantCulture)
            Parametri = Parametri & "&PAYMENTREQUEST_0_TAXAMT=" & Iva.ToString("F2", System.Globalization.CultureInfo.InvariantCulture)
            Parametri = Parametri & "&PAYMENTREQUEST_0_SHIPPINGAMT=" & Spedizione.ToString("F2", System.Globalization.CultureInfo.InvariantCulture)

            TotaleProdotto = Math.Round(TotaleProdotto, 2)
            TotaleProdotto = TotaleProdotto + (Math.Round(Iva, 2) + Math.Round(Spedizione, 2))
            Parametri = Parametri & "&PAYMENTREQUEST_0_AMT=" & TotaleProdotto.ToString("F2", System.Globalization.CultureInfo.InvariantCulture)
            Parametri = Parametri & "&LOGOIMG=" & CodificaValore(Logo)
            Parametri = Parametri & "&PAYMENTREQUEST_0_CUSTOM=" & CodificaValore(Indirizzo & "," & Pagamento & "," & TipoSpedizione &
            "," & Utente)

            Dim response As String = HttpCall(Parametri)
            Dim DecodeUrlString As String = System.Web.HttpUtility.UrlDecode(response, System.Text.Encoding.Default)

            'archivio i singoli valori separati dal simbolo &
            Dim ResponseDictionary As New Dictionary(Of String, String)
            For Each i2 As String In DecodeUrlString.Split("&")
                If i2.Split("=") IsNot Nothing AndAlso i2.Split("=").Count > 1 Then
                    ResponseDictionary.Add(i2.Split("=")(0), i2.Split("=")(1))
                ElseIf i2.Split("=") IsNot Nothing AndAlso i2.Split("=").Count > 0 Then
                    ResponseDictionary.Add(i2.Split("=")(0), "")
                End If
            Next


            If ResponseDictionary.ContainsKey("ACK") Then
                If (ResponseDictionary("ACK") & "").ToLower = "success" OrElse (ResponseDictionary("ACK") & "").ToLower = "successwithwarning" Then
                    ' The transaction ID key is read without checking that it exists, so a missing
                    ' key throws and is handled by the Catch below.
                    Return ResponseDictionary("PAYMENTINFO_0_TRANSACTIONID")
                End If
            End If

            Return ""

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Percent-encodes a value as UTF-8, and spaces become "+".
    ''' </summary>
    Private Shared Function CodificaValore(ByVal Valore As String) As String
        Return System.Web.HttpUtility.UrlEncode(Valore, System.Text.Encoding.UTF8)
    End Function

    ''' <summary>
    ''' Returns the raw response body, or an empty string if writing, sending or reading fails.
    ''' </summary>
    Private Function HttpCall(ByVal ParametriValue As String) As String
        Try
            ' Credentials and the API version are always appended last, so callers pass only the
            ' method-specific parameters.
            Dim RequestParam = ParametriValue & "&USER=" & CodificaValore(APIUsername) & "&PWD=" & CodificaValore(APIPassword) & "&SIGNATURE=" & CodificaValore(APISignature) & "&VERSION=63.0"

            Dim Request As System.Net.HttpWebRequest = DirectCast(System.Net.WebRequest.Create(IndirizzoFunzioniPayPal), System.Net.HttpWebRequest)
            Request.Method = "POST"
            ' The length is the UTF-8 byte count, which matches what StreamWriter writes with its
            ' default UTF-8 encoding without a byte order mark. A different encoding would make
            ' the declared length wrong.
            Request.ContentLength = System.Text.Encoding.UTF8.GetByteCount(RequestParam)

            Try
                Using writer = New System.IO.StreamWriter(Request.GetRequestStream())
                    writer.Write(RequestParam)
                End Using

            Catch generatedExceptionName As Exception
                Return ""
            End Try

            ' GetResponse throws a WebException for error HTTP statuses, and the outer Catch turns
            ' that into an empty string.
            Dim response As System.Net.HttpWebResponse = DirectCast(Request.GetResponse(), System.Net.HttpWebResponse)

            Dim responseText As String
            Using responseReader = New System.IO.StreamReader(response.GetResponseStream())
                responseText = responseReader.ReadToEnd()
            End Using

            Return responseText

        Catch ex As Exception
            ' An empty reply parses in the callers to a single entry with key "" and no ACK, so
            ' they report failure. They do not throw.
            Return ""
        End Try
    End Function
End Class
