' Serves two complaint-portal web operations that read documents and products from the company
' database, limited to the company and billing-customer pairs linked to the caller's login. Each
' method opens the login connection, validates the request on it and builds the shared Utility
' from Login, then opens the company connection and runs SQL assembled from the arguments.
' SearchDocuments first picks a page of document keys, then loads every row for those keys and
' folds them into one entry per document with summed quantities per product. GetProducts lists
' products with their reference codes, restricted to products found in the caller's documents. On
' any exception both log it and return a Nothing result, with the status code and description
' taken from the exception.
Imports TelnoVanWS
Imports TelnoVanWS.ComplaintPortal
Imports System.ServiceModel.Web
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports System.Data.Odbc
Imports System.Net

Partial Public Class PegasoMobile
  Implements TelnoVanWS.PegasoMobile.IPegasoMobile, ActivityReport.IActivityReport, HumanResources.IHumanResourcesAPI, ComplaintPortal.ICommercialComplaintsAPI

#Region "Gestione Reclami "

  ''' <summary>
  ''' Returns the complaint documents visible to the caller, optionally filtered by product code and
  ''' by a partial document number whose column TipoDoc chooses.
  ''' </summary>
  Public Function SearchDocuments(product As String, QueryDoc As String, TipoDoc As String) As GetResult(Of List(Of TelnoVanWS.ComplaintPortal.ComplaintDocumentInfo)) Implements ComplaintPortal.ICommercialComplaintsAPI.SearchDocuments
    Dim aziendaCon As New OdbcConnection : Dim loginCon As New OdbcConnection
    Try
      Dim tmp As Integer = 0
      ' tmp is the page size: a parsable NUMDOCRECLAMI setting is passed through Clamp with bounds
      ' 15 and 200, and a missing or non-numeric setting gives 50.
      If Integer.TryParse(System.Configuration.ConfigurationManager.AppSettings("NUMDOCRECLAMI"), tmp) Then tmp = TelnoVan.TelnoVan.Clamp(tmp, 15, 200) Else tmp = 50

      ' invalidation cache
      FunzioniWS.InterceptRequest(ctx)
      ' The login connection must be open before ValidaRequest and RecuperaEntitaCollegate, which
      ' both read through it.
      loginCon.ConnectionString = Login.DBString
      loginCon.Open()
      ' MobileAccess non conosco questo accesso ma ho copiato dal client
      Dim MobileAccess = FunzioniWS.ValidaRequest(loginCon, ctx, Login)
      ' Utility is replaced on every call and builds all the SQL fragments and queries below, so
      ' it must exist before any of them.
      Utility = New TelnoVan.TelnoVan(Login)

      aziendaCon.ConnectionString = Login.DBAziendaString
      aziendaCon.Open()

      ' Recupero le ditte/clienti proposti eventualmente nel login
      Dim DittaCliente As Dictionary(Of String, List(Of String)) = RecuperaEntitaCollegate(loginCon)
      ' A login with no linked company/customer pairs gets 403, so from here on every
      ' DittaCliente.Count > 0 test holds.
      If DittaCliente.Count <= 0 Then Throw WSDescException.NoLog(HttpStatusCode.Forbidden, "Forbidden")
      Dim RFunzioni As Dictionary(Of String, String) = Utility.GetFunctions(loginCon, "GestioneReclami", )
      Dim RParametri As Dictionary(Of String, String) = Utility.GetParameters(loginCon, "GestioneReclami", )
      Dim RVocabolario As Dictionary(Of String, String) = Utility.GetDictionary(Login.Lingua, Login.RootPath & "\PWNET\Applications\GestioneReclami\Dictionary", "application")

      Dim FunzioniReclami As New PWKernel.FunzioniReclami(Me.Login)
      Dim FunzioniRap As New PWKernel.FunzioniRapportini(Me.Login)
      Dim FP As New PWKernel.FunzioniPegasoWeb(Me.Login)

      ' The first query groups on the three document keys, so pagination counts documents rather
      ' than product rows.
      Dim SQL As String = "SELECT CHIAVEDDT,CHIAVEORDINE,CHIAVEFATTURA FROM vl_doc_reclami "
      Dim SQLWhere As String = " WHERE (1=1) "

      If product.IsNotEmpty() Then SQLWhere &= " AND PRODOTTO = '" & Utility.ValidateString(product) & "'"

      If QueryDoc.IsNotEmpty Then
        SQLWhere &= " AND "
        ' FAT searches invoice numbers, ORD order numbers, and any other value, including empty,
        ' delivery-note numbers, always as a substring match.
        Select Case TipoDoc
          Case "FAT" : SQLWhere &= " NUMEROFATTURA LIKE '%" & Utility.ValidateString(QueryDoc) & "%'"
          Case "ORD" : SQLWhere &= " NUMEROORDINE LIKE '%" & Utility.ValidateString(QueryDoc) & "%'"
          Case Else : SQLWhere &= " NUMERODDT LIKE '%" & Utility.ValidateString(QueryDoc) & "%'"
        End Select
      End If

      ' Builds one clause per company, OR-ed together, so a row passes when its company matches a
      ' key and its billing customer is in that key's list; e.g. companies A and B give (A clause)
      ' OR (B clause).
      If DittaCliente.Count > 0 Then
        Dim LsDittaCliente As New List(Of String)
        For Each DC As KeyValuePair(Of String, List(Of String)) In DittaCliente
          LsDittaCliente.Add(" (DITTA = '" & Utility.ValidateString(DC.Key) & "' AND " &
                             "CLIENTEFATTURAZIONE IN (" & DC.Value.ToSqList(Login) & "))")
        Next
        SQLWhere &= " AND (" & String.Join(" OR ", LsDittaCliente) & " )"
      End If

      SQL &= SQLWhere
      SQL &= " GROUP BY CHIAVEDDT,CHIAVEORDINE,CHIAVEFATTURA"
      ' MAX is needed because the dates are not grouped columns; the newest delivery notes come
      ' first, then the newest invoices.
      SQL &= " ORDER BY MAX(DATADDT) DESC,CHIAVEDDT,MAX(DATAFATTURA) DESC,CHIAVEFATTURA DESC"
      SQL &= Utility.SQL_Paginate(0, tmp)

      Dim Ie As IEnumerator(Of DataRow) = Utility.GetIEnumerator(aziendaCon, SQL)
      If Ie Is Nothing Then Throw WSDescException.GenericError("er_GetIEnumerable_SearchDocuments SQL: {0}", SQL)
      ' A row with a positive delivery-note key is kept by that key; any other row is kept by its
      ' invoice key, e.g. CHIAVEDDT 0 and CHIAVEFATTURA 77 adds 77 to IsFATKey. The sets drop
      ' duplicates.
      Dim IsDDTKey As New HashSet(Of Integer), IsFATKey As New HashSet(Of Integer)
      While Ie.MoveNext
        If Ie.Current("CHIAVEDDT") > 0 Then IsDDTKey.Add(Ie.Current("CHIAVEDDT")) Else IsFATKey.Add(Ie.Current("CHIAVEFATTURA"))
      End While

      Dim Lst As New List(Of TelnoVanWS.ComplaintPortal.ComplaintDocumentInfo)
      ' Rows are merged by company plus the three keys, so one document spread over many product
      ' rows yields a single entry.
      Dim dic As New Dictionary(Of Tuple(Of String, Integer, Integer, Integer), TelnoVanWS.ComplaintPortal.ComplaintDocumentInfo)

      If IsDDTKey.Count > 0 OrElse IsFATKey.Count > 0 Then
        SQL = "SELECT * FROM vl_doc_reclami"

        ' The group matches the chosen delivery notes, or invoice rows with no delivery note; with
        ' no delivery-note keys it starts with CHIAVEDDT = 0, so the OR that follows still has a
        ' left operand.
        SQLWhere = " WHERE ("
        If IsDDTKey.Count > 0 Then
          SQLWhere &= " CHIAVEDDT IN (" & String.Join(",", IsDDTKey) & ")"
        Else
          SQLWhere &= " CHIAVEDDT = 0"
        End If
        If IsFATKey.Count > 0 Then
          SQLWhere &= " OR (CHIAVEFATTURA IN (" & String.Join(",", IsFATKey) & ") AND CHIAVEDDT = 0)"
        End If
        SQLWhere &= ")"

        ' The number and company filters are repeated so the row query keeps the first query's
        ' limits; the product filter is not, so each document keeps all its products and the
        ' product check happens after loading.
        If QueryDoc.IsNotEmpty Then
          SQLWhere &= " AND "
          Select Case TipoDoc
            Case "FAT" : SQLWhere &= " NUMEROFATTURA LIKE '%" & Utility.ValidateString(QueryDoc) & "%'"
            Case "ORD" : SQLWhere &= " NUMEROORDINE LIKE '%" & Utility.ValidateString(QueryDoc) & "%'"
            Case Else : SQLWhere &= " NUMERODDT LIKE '%" & Utility.ValidateString(QueryDoc) & "%'"
          End Select
        End If

        If DittaCliente.Count > 0 Then
          Dim LsDittaCliente As New List(Of String)
          For Each DC As KeyValuePair(Of String, List(Of String)) In DittaCliente
            LsDittaCliente.Add(" (DITTA = '" & Utility.ValidateString(DC.Key) & "' AND " &
                               "CLIENTEFATTURAZIONE IN (" & DC.Value.ToSqList(Login) & "))")
          Next
          SQLWhere &= " AND (" & String.Join(" OR ", LsDittaCliente) & " )"
        End If
        SQL &= SQLWhere
        ' The same ordering as the first query keeps Lst in the order the documents were paged.
        SQL &= " ORDER BY DATADDT DESC,CHIAVEDDT,CHIAVERIGADDT DESC,DATAFATTURA DESC,CHIAVEFATTURA DESC"

        Ie = Utility.GetIEnumerator(aziendaCon, SQL)
        If Ie Is Nothing Then Throw WSDescException.GenericError("er_GetIEnumerable_SearchDocuments SQL: {0}", SQL)
        While Ie.MoveNext

          Dim Doc As TelnoVanWS.ComplaintPortal.ComplaintDocumentInfo = Nothing
          Dim tk As New Tuple(Of String, Integer, Integer, Integer)(Ie.Current("DITTA"), Ie.Current("CHIAVEDDT"), Ie.Current("CHIAVEORDINE"), Ie.Current("CHIAVEFATTURA"))
          ' Only the first row of a key fills the header fields; later rows of the same document
          ' only add product quantities.
          If Not dic.TryGetValue(tk, Doc) Then
            Doc = New TelnoVanWS.ComplaintPortal.ComplaintDocumentInfo
            Doc.Company = Ie.Current("DITTA")
            Doc.DeliveryNoteKey = Ie.Current("CHIAVEDDT")
            Doc.DeliveryNoteNumber = Ie.Current("NUMERODDT")
            Doc.DeliveryNoteDate = DateTimeExtensions.DateOrNull(Ie.Current("DATADDT"))
            Doc.OrderKey = Ie.Current("CHIAVEORDINE")
            Doc.OrderNumber = Ie.Current("NUMEROORDINE")
            Doc.OrderDate = DateTimeExtensions.DateOrNull(Ie.Current("DATAORDINE"))
            Doc.InvoiceKey = Ie.Current("CHIAVEFATTURA")
            Doc.InvoiceNumber = Ie.Current("NUMEROFATTURA")
            Doc.InvoiceDate = DateTimeExtensions.DateOrNull(Ie.Current("DATAFATTURA"))
            Lst.Add(Doc)
            dic.Add(tk, Doc)
          End If

          ' Quantities add up per product code, e.g. two rows of P1 with QTA 3 and 2 leave
          ' Products("P1") = 5.
          If Not Doc.Products.ContainsKey(Ie.Current("PRODOTTO")) Then Doc.Products(Ie.Current("PRODOTTO")) = 0
          Doc.Products(Ie.Current("PRODOTTO")) += Ie.Current("QTA")
        End While
      End If

      aziendaCon.Close()
      loginCon.Close()
      ' The header reads false when the loaded count reaches the page size, meaning more documents
      ' may exist; with tmp 50 and 50 documents it is "false". It is set before the product filter
      ' below shrinks the list.
      If Lst.Count >= tmp Then ctx.OutgoingResponse.Headers.Set("VND.raldefen.finished", "false") Else ctx.OutgoingResponse.Headers.Set("VND.raldefen.finished", "true")
      ' Keeps only documents whose product map has the exact requested code.
      If product.IsNotEmpty() Then Lst = Lst.Where(Function(x) x.Products.ContainsKey(product)).ToList()
      ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
      Return New GetResult(Of List(Of TelnoVanWS.ComplaintPortal.ComplaintDocumentInfo))(Lst, "")
    Catch ex As Exception
      Log(ex)
      ' The status code and message come from the caught exception, so a Forbidden thrown above
      ' reaches the client as 403.
      ctx.OutgoingResponse.StatusCode = ex.StatusCode
      Return New GetResult(Of List(Of TelnoVanWS.ComplaintPortal.ComplaintDocumentInfo))(Nothing, ex.Description)
    Finally
      ' Closes whatever an exception left open between an Open and the normal Close calls.
      If aziendaCon.State <> ConnectionState.Closed Then aziendaCon.Close()
      If loginCon.State <> ConnectionState.Closed Then loginCon.Close()
    End Try
  End Function

  ''' <summary>
  ''' Returns up to 50 products found in the caller's documents, optionally narrowed by text,
  ''' company and specific document keys.
  ''' </summary>
  Public Function GetProducts(Prodotto As String, Azienda As String, chiaveDDT As Integer, chiaveOrdine As Integer, chiaveFattura As Integer) As GetResult(Of List(Of TelnoVanWS.ComplaintPortal.PortalProduct)) Implements ComplaintPortal.ICommercialComplaintsAPI.GetProducts
    Dim aziendaCon As New OdbcConnection : Dim loginCon As New OdbcConnection
    Try
      ' invalidation cache
      FunzioniWS.InterceptRequest(ctx)
      loginCon.ConnectionString = Login.DBString
      loginCon.Open()
      ' MobileAccess non conosco questo accesso ma ho copiato dal client
      Dim MobileAccess = FunzioniWS.ValidaRequest(loginCon, ctx, Login)
      Utility = New TelnoVan.TelnoVan(Login)

      aziendaCon.ConnectionString = Login.DBAziendaString
      aziendaCon.Open()

      Dim RFunzioni As Dictionary(Of String, String) = Utility.GetFunctions(loginCon, "GestioneReclami", )
      Dim RParametri As Dictionary(Of String, String) = Utility.GetParameters(loginCon, "GestioneReclami", )
      Dim RVocabolario As Dictionary(Of String, String) = Utility.GetDictionary(Login.Lingua, Login.RootPath & "\PWNET\Applications\GestioneReclami\Dictionary", "application")

      ' Recupero le ditte/clienti proposti eventualmente nel login
      Dim DittaCliente As Dictionary(Of String, List(Of String)) = RecuperaEntitaCollegate(loginCon)
      If DittaCliente.Count <= 0 Then Throw WSDescException.NoLog(HttpStatusCode.Forbidden, "Forbidden")
      Dim FunzioniReclami As New PWKernel.FunzioniReclami(Me.Login)
      Dim FunzioniRap As New PWKernel.FunzioniRapportini(Me.Login)
      Dim FP As New PWKernel.FunzioniPegasoWeb(Me.Login)

      ' R joins the base reference (empty CODICEELEMENTO) and RC any reference, both valid on
      ' today's date as an integer between VALIDITADA and VALIDITAA; a product with a null or
      ' empty company matches references of any company.
      Dim SQL As String = "SELECT P.CODICE,P.DESCRIZIONE,COALESCE(R.CODICEREFERENZAPRODOTTO,'') AS CODREFBASE,COALESCE(R.DESCRIZIONEREFERENZAPRODOTTO,'') AS DESCREFBASE, " &
                          "COALESCE(MIN(RC.CODICEREFERENZAPRODOTTO),'') AS CODREFCLIE,COALESCE(MIN(RC.DESCRIZIONEREFERENZAPRODOTTO),'') AS DESCREFCLIE " &
                          "FROM  vl_prod_global P " &
                          "LEFT JOIN vl_prod_ref_global R ON p.CODICE = R.CODICEPRODOTTO  AND (P.DITTA IS NULL OR P.DITTA = '' OR P.DITTA = R.DITTA) AND " &
                          "CODICEELEMENTO = '' AND (" & Date.Today.ToInt() & " >= R.VALIDITADA AND " & Date.Today.ToInt() & " <= R.VALIDITAA ) " &
                          "LEFT JOIN vl_prod_ref_global RC ON p.CODICE = RC.CODICEPRODOTTO  AND (P.DITTA IS NULL OR P.DITTA = '' OR P.DITTA = RC.DITTA) AND" &
                          " (" & Date.Today.ToInt() & " >= RC.VALIDITADA AND " & Date.Today.ToInt() & " <= RC.VALIDITAA )"

      ' These clauses are appended to RC's ON condition before the WHERE, so they limit which
      ' customer references join without dropping products that have none.
      If DittaCliente.Count > 0 Then
        Dim LsDittaCliente As New List(Of String)
        For Each DC As KeyValuePair(Of String, List(Of String)) In DittaCliente
          LsDittaCliente.Add(" (RC.DITTA = '" & Utility.ValidateString(DC.Key, TelnoVan.TelnoVan.MatchType.AllString) & "' AND " &
                             "RC.CODICEELEMENTO  IN (" & DC.Value.ToSqList(Login) & "))")
        Next
        SQL &= " AND (" & String.Join(" OR ", LsDittaCliente) & " )"
      End If

      SQL = SQL & " WHERE (1 = 1)"

      ' The text matches the product's "code - description", or the customer reference when one
      ' joined, otherwise the base reference; an empty reference description falls back to the
      ' product description.
      If Prodotto.IsNotEmpty() Then
        SQL &= " AND (" &
              "CONCAT(P.CODICE,' - ',P.DESCRIZIONE) LIKE '%" & Utility.ValidateString(Prodotto) & "%' "
        SQL &= " OR 1 = CASE WHEN RC.CODICEREFERENZAPRODOTTO IS NULL THEN "   ' se non aveva un codice cliente
        SQL &= "     CASE WHEN CONCAT(R.CODICEREFERENZAPRODOTTO,' - ',COALESCE(NULLIF(R.DESCRIZIONEREFERENZAPRODOTTO,''),P.DESCRIZIONE)) LIKE '%" & Utility.ValidateString(Prodotto) & "%' THEN 1 ELSE 0 END"
        SQL &= "     ELSE CASE WHEN CONCAT(RC.CODICEREFERENZAPRODOTTO,' - ',COALESCE(NULLIF(RC.DESCRIZIONEREFERENZAPRODOTTO,''),P.DESCRIZIONE)) LIKE '%" & Utility.ValidateString(Prodotto) & "%' THEN 1 ELSE 0 END"
        SQL &= " END)"
      End If
      ' The subquery keeps only products that appear in documents of the caller's company/customer
      ' pairs.
      SQL &= " AND CODICE IN (SELECT PRODOTTO FROM vl_doc_reclami WHERE "
      If DittaCliente.Count > 0 Then
        Dim LsDittaCliente As New List(Of String)
        For Each DC As KeyValuePair(Of String, List(Of String)) In DittaCliente
          LsDittaCliente.Add(" (vl_doc_reclami.DITTA = '" & Utility.ValidateString(DC.Key, MatchType.AllString) & "' AND " &
                             "vl_doc_reclami.CLIENTEFATTURAZIONE IN (" & DC.Value.ToSqList(Login) & ")) ")
        Next
        SQL &= " (" & String.Join(" OR ", LsDittaCliente) & " )"
        If Azienda.IsNotEmpty Then SQL &= " AND vl_doc_reclami.DITTA = '" & Utility.ValidateString(Azienda, MatchType.AllString) & "'"
        ' Delivery-note and order keys filter at zero or above, so only a negative value disables
        ' them; the invoice key filters only when above zero.
        If chiaveDDT >= 0 Then SQL &= " AND vl_doc_reclami.CHIAVEDDT = " & chiaveDDT
        If chiaveOrdine >= 0 Then SQL &= " AND vl_doc_reclami.CHIAVEORDINE = " & chiaveOrdine
        If chiaveFattura > 0 Then SQL &= " AND vl_doc_reclami.CHIAVEFATTURA = " & chiaveFattura
      End If

      SQL = SQL & " )"
      ' Multiple customer references per product collapse to one row through the MIN columns
      ' selected above.
      SQL &= " GROUP BY P.CODICE,P.DESCRIZIONE,R.CODICEREFERENZAPRODOTTO,R.DESCRIZIONEREFERENZAPRODOTTO"
      SQL &= " ORDER BY CODICE "
      SQL &= Utility.SQL_Paginate(0, 50)

      Dim Ie As IEnumerator(Of DataRow) = Utility.GetIEnumerator(aziendaCon, SQL)
      If Ie Is Nothing Then Throw WSDescException.GenericError("er_GetIEnumerable_GetProducts SQL: {0}", SQL)
      Dim Lst As New List(Of TelnoVanWS.ComplaintPortal.PortalProduct)
      While Ie.MoveNext
        Dim Prd As New TelnoVanWS.ComplaintPortal.PortalProduct With {.Key = Ie.Current("CODICE").ToString(), .Description = Ie.Current("DESCRIZIONE")}
        ' A non-empty customer reference wins; otherwise the base reference code and description
        ' are used.
        Prd.ClientReferenceCode = If(Ie.Current("CODREFCLIE").ToString().IsEmpty(), Ie.Current("CODREFBASE"), Ie.Current("CODREFCLIE"))
        Prd.ClientReferenceDesc = If(Ie.Current("CODREFCLIE").ToString().IsEmpty(), Ie.Current("DESCREFBASE"), Ie.Current("DESCREFCLIE"))
        ' A reference code with no description takes the product's own description.
        If Prd.ClientReferenceCode.IsNotEmpty AndAlso Prd.ClientReferenceDesc.IsEmpty Then Prd.ClientReferenceDesc = Prd.Description
        Lst.Add(Prd)
      End While
      aziendaCon.Close()
      loginCon.Close()
      ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
      Return New GetResult(Of List(Of TelnoVanWS.ComplaintPortal.PortalProduct))(Lst, "")
    Catch ex As Exception
      Log(ex)
      ctx.OutgoingResponse.StatusCode = ex.StatusCode
      Return New GetResult(Of List(Of TelnoVanWS.ComplaintPortal.PortalProduct))(Nothing, ex.Description)
    Finally
      ' Closes whatever an exception left open between an Open and the normal Close calls.
      If aziendaCon.State <> ConnectionState.Closed Then aziendaCon.Close()
      If loginCon.State <> ConnectionState.Closed Then loginCon.Close()
    End Try
  End Function

#End Region

End Class
