' Turns a price-list tier into a detailed price and resolves a product code before handing tier
' calculation to an overload. CalcolaListinoDettagliato gathers every positive discount on the
' tier into ten ordered slots. It then applies the first nine in cascade to the unit price, and
' applies the tenth only to a second running value. CalcolaScaglioneValiditaAl loads the product
' record for a code, rejects a blank result, and forwards all its arguments to the overload that
' takes the product object. Both methods log any exception with the current user and return a
' failure value instead of rethrowing.
Imports System
Imports System.Data.Odbc
Imports System.Collections
Imports System.Runtime.Serialization.Formatters.Binary
Imports PWStatistiche
Imports PWTabelleInterfaccia
Imports TelnoVan

Partial Public Class FunzioniListini

  ''' <summary>
  ''' Builds a ListinoDettagliato from one Scaglione in two passes: first it packs the eleven
  ''' discount fields into slots, then it discounts the unit price by those slots. The result keeps
  ''' the undiscounted unit price together with each slot and two final values. A Nothing tier or an
  ''' arithmetic overflow goes to the Catch block, so callers must handle a Nothing result.
  ''' </summary>
  Public Function CalcolaListinoDettagliato(ByVal Listino As Scaglione) As ListinoDettagliato
    Try
      ' Every slot starts at zero, and zero means the slot is free. The packing blocks below
      ' depend on this, because they only ever write positive values into free slots.
      Dim sconto1 As Decimal = 0
      Dim sconto2 As Decimal = 0
      Dim sconto3 As Decimal = 0
      Dim sconto4 As Decimal = 0
      Dim sconto5 As Decimal = 0
      Dim sconto6 As Decimal = 0
      Dim sconto7 As Decimal = 0
      Dim sconto8 As Decimal = 0
      Dim sconto9 As Decimal = 0
      ' scontoNC gets a value only after sconto1 to sconto9 are all filled. It therefore holds the
      ' tenth positive discount in source order, whichever field that came from.
      Dim scontoNC As Decimal = 0

      ' Each source discount is packed the same way: if it is greater than zero, it goes into the
      ' first slot that is still zero. Zero or negative discounts are skipped and take no slot. So
      ' slots fill left to right with no gaps. For example, Sconto1 = 0, Sconto2 = 10 and Sconto3
      ' = 5 give sconto1 = 10 and sconto2 = 5.
      If Listino.Sconto1 > 0 Then
        If sconto1 = 0 Then
          sconto1 = Listino.Sconto1
        ElseIf sconto2 = 0 Then
          sconto2 = Listino.Sconto1
        ElseIf sconto3 = 0 Then
          sconto3 = Listino.Sconto1
        ElseIf sconto4 = 0 Then
          sconto4 = Listino.Sconto1
        ElseIf sconto5 = 0 Then
          sconto5 = Listino.Sconto1
        ElseIf sconto6 = 0 Then
          sconto6 = Listino.Sconto1
        ElseIf sconto7 = 0 Then
          sconto7 = Listino.Sconto1
        ElseIf sconto8 = 0 Then
          sconto8 = Listino.Sconto1
        ElseIf sconto9 = 0 Then
          sconto9 = Listino.Sconto1
        ElseIf scontoNC = 0 Then
          scontoNC = Listino.Sconto1
        End If
      End If

      If Listino.Sconto2 > 0 Then
        If sconto1 = 0 Then
          sconto1 = Listino.Sconto2
        ElseIf sconto2 = 0 Then
          sconto2 = Listino.Sconto2
        ElseIf sconto3 = 0 Then
          sconto3 = Listino.Sconto2
        ElseIf sconto4 = 0 Then
          sconto4 = Listino.Sconto2
        ElseIf sconto5 = 0 Then
          sconto5 = Listino.Sconto2
        ElseIf sconto6 = 0 Then
          sconto6 = Listino.Sconto2
        ElseIf sconto7 = 0 Then
          sconto7 = Listino.Sconto2
        ElseIf sconto8 = 0 Then
          sconto8 = Listino.Sconto2
        ElseIf sconto9 = 0 Then
          sconto9 = Listino.Sconto2
        ElseIf scontoNC = 0 Then
          scontoNC = Listino.Sconto2
        End If
      End If

      If Listino.Sconto3 > 0 Then
        If sconto1 = 0 Then
          sconto1 = Listino.Sconto3
        ElseIf sconto2 = 0 Then
          sconto2 = Listino.Sconto3
        ElseIf sconto3 = 0 Then
          sconto3 = Listino.Sconto3
        ElseIf sconto4 = 0 Then
          sconto4 = Listino.Sconto3
        ElseIf sconto5 = 0 Then
          sconto5 = Listino.Sconto3
        ElseIf sconto6 = 0 Then
          sconto6 = Listino.Sconto3
        ElseIf sconto7 = 0 Then
          sconto7 = Listino.Sconto3
        ElseIf sconto8 = 0 Then
          sconto8 = Listino.Sconto3
        ElseIf sconto9 = 0 Then
          sconto9 = Listino.Sconto3
        ElseIf scontoNC = 0 Then
          scontoNC = Listino.Sconto3
        End If
      End If

      ' The category discounts are packed after the three general discounts, so they take
      ' whichever slots those left free.
      If Listino.ScontoCateProd1 > 0 Then
        If sconto1 = 0 Then
          sconto1 = Listino.ScontoCateProd1
        ElseIf sconto2 = 0 Then
          sconto2 = Listino.ScontoCateProd1
        ElseIf sconto3 = 0 Then
          sconto3 = Listino.ScontoCateProd1
        ElseIf sconto4 = 0 Then
          sconto4 = Listino.ScontoCateProd1
        ElseIf sconto5 = 0 Then
          sconto5 = Listino.ScontoCateProd1
        ElseIf sconto6 = 0 Then
          sconto6 = Listino.ScontoCateProd1
        ElseIf sconto7 = 0 Then
          sconto7 = Listino.ScontoCateProd1
        ElseIf sconto8 = 0 Then
          sconto8 = Listino.ScontoCateProd1
        ElseIf sconto9 = 0 Then
          sconto9 = Listino.ScontoCateProd1
        ElseIf scontoNC = 0 Then
          scontoNC = Listino.ScontoCateProd1
        End If
      End If

      If Listino.ScontoCateProd2 > 0 Then
        If sconto1 = 0 Then
          sconto1 = Listino.ScontoCateProd2
        ElseIf sconto2 = 0 Then
          sconto2 = Listino.ScontoCateProd2
        ElseIf sconto3 = 0 Then
          sconto3 = Listino.ScontoCateProd2
        ElseIf sconto4 = 0 Then
          sconto4 = Listino.ScontoCateProd2
        ElseIf sconto5 = 0 Then
          sconto5 = Listino.ScontoCateProd2
        ElseIf sconto6 = 0 Then
          sconto6 = Listino.ScontoCateProd2
        ElseIf sconto7 = 0 Then
          sconto7 = Listino.ScontoCateProd2
        ElseIf sconto8 = 0 Then
          sconto8 = Listino.ScontoCateProd2
        ElseIf sconto9 = 0 Then
          sconto9 = Listino.ScontoCateProd2
        ElseIf scontoNC = 0 Then
          scontoNC = Listino.ScontoCateProd2
        End If
      End If
      If Listino.ScontoCateProd3 > 0 Then
        If sconto1 = 0 Then
          sconto1 = Listino.ScontoCateProd3
        ElseIf sconto2 = 0 Then
          sconto2 = Listino.ScontoCateProd3
        ElseIf sconto3 = 0 Then
          sconto3 = Listino.ScontoCateProd3
        ElseIf sconto4 = 0 Then
          sconto4 = Listino.ScontoCateProd3
        ElseIf sconto5 = 0 Then
          sconto5 = Listino.ScontoCateProd3
        ElseIf sconto6 = 0 Then
          sconto6 = Listino.ScontoCateProd3
        ElseIf sconto7 = 0 Then
          sconto7 = Listino.ScontoCateProd3
        ElseIf sconto8 = 0 Then
          sconto8 = Listino.ScontoCateProd3
        ElseIf sconto9 = 0 Then
          sconto9 = Listino.ScontoCateProd3
        ElseIf scontoNC = 0 Then
          scontoNC = Listino.ScontoCateProd3
        End If
      End If

      ' The five unconditional discounts are packed last. With eleven source fields and ten slots,
      ' an eleventh positive discount finds no free slot and is not recorded.
      If Listino.ScontoIncondizionato1 > 0 Then
        If sconto1 = 0 Then
          sconto1 = Listino.ScontoIncondizionato1
        ElseIf sconto2 = 0 Then
          sconto2 = Listino.ScontoIncondizionato1
        ElseIf sconto3 = 0 Then
          sconto3 = Listino.ScontoIncondizionato1
        ElseIf sconto4 = 0 Then
          sconto4 = Listino.ScontoIncondizionato1
        ElseIf sconto5 = 0 Then
          sconto5 = Listino.ScontoIncondizionato1
        ElseIf sconto6 = 0 Then
          sconto6 = Listino.ScontoIncondizionato1
        ElseIf sconto7 = 0 Then
          sconto7 = Listino.ScontoIncondizionato1
        ElseIf sconto8 = 0 Then
          sconto8 = Listino.ScontoIncondizionato1
        ElseIf sconto9 = 0 Then
          sconto9 = Listino.ScontoIncondizionato1
        ElseIf scontoNC = 0 Then
          scontoNC = Listino.ScontoIncondizionato1
        End If
      End If

      If Listino.ScontoIncondizionato2 > 0 Then
        If sconto1 = 0 Then
          sconto1 = Listino.ScontoIncondizionato2
        ElseIf sconto2 = 0 Then
          sconto2 = Listino.ScontoIncondizionato2
        ElseIf sconto3 = 0 Then
          sconto3 = Listino.ScontoIncondizionato2
        ElseIf sconto4 = 0 Then
          sconto4 = Listino.ScontoIncondizionato2
        ElseIf sconto5 = 0 Then
          sconto5 = Listino.ScontoIncondizionato2
        ElseIf sconto6 = 0 Then
          sconto6 = Listino.ScontoIncondizionato2
        ElseIf sconto7 = 0 Then
          sconto7 = Listino.ScontoIncondizionato2
        ElseIf sconto8 = 0 Then
          sconto8 = Listino.ScontoIncondizionato2
        ElseIf sconto9 = 0 Then
          sconto9 = Listino.ScontoIncondizionato2
        ElseIf scontoNC = 0 Then
          scontoNC = Listino.ScontoIncondizionato2
        End If
      End If

      If Listino.ScontoIncondizionato3 > 0 Then
        If sconto1 = 0 Then
          sconto1 = Listino.ScontoIncondizionato3
        ElseIf sconto2 = 0 Then
          sconto2 = Listino.ScontoIncondizionato3
        ElseIf sconto3 = 0 Then
          sconto3 = Listino.ScontoIncondizionato3
        ElseIf sconto4 = 0 Then
          sconto4 = Listino.ScontoIncondizionato3
        ElseIf sconto5 = 0 Then
          sconto5 = Listino.ScontoIncondizionato3
        ElseIf sconto6 = 0 Then
          sconto6 = Listino.ScontoIncondizionato3
        ElseIf sconto7 = 0 Then
          sconto7 = Listino.ScontoIncondizionato3
        ElseIf sconto8 = 0 Then
          sconto8 = Listino.ScontoIncondizionato3
        ElseIf sconto9 = 0 Then
          sconto9 = Listino.ScontoIncondizionato3
        ElseIf scontoNC = 0 Then
          scontoNC = Listino.ScontoIncondizionato3
        End If
      End If

      If Listino.ScontoIncondizionato4 > 0 Then
        If sconto1 = 0 Then
          sconto1 = Listino.ScontoIncondizionato4
        ElseIf sconto2 = 0 Then
          sconto2 = Listino.ScontoIncondizionato4
        ElseIf sconto3 = 0 Then
          sconto3 = Listino.ScontoIncondizionato4
        ElseIf sconto4 = 0 Then
          sconto4 = Listino.ScontoIncondizionato4
        ElseIf sconto5 = 0 Then
          sconto5 = Listino.ScontoIncondizionato4
        ElseIf sconto6 = 0 Then
          sconto6 = Listino.ScontoIncondizionato4
        ElseIf sconto7 = 0 Then
          sconto7 = Listino.ScontoIncondizionato4
        ElseIf sconto8 = 0 Then
          sconto8 = Listino.ScontoIncondizionato4
        ElseIf sconto9 = 0 Then
          sconto9 = Listino.ScontoIncondizionato4
        ElseIf scontoNC = 0 Then
          scontoNC = Listino.ScontoIncondizionato4
        End If
      End If

      If Listino.ScontoIncondizionato5 > 0 Then
        If sconto1 = 0 Then
          sconto1 = Listino.ScontoIncondizionato5
        ElseIf sconto2 = 0 Then
          sconto2 = Listino.ScontoIncondizionato5
        ElseIf sconto3 = 0 Then
          sconto3 = Listino.ScontoIncondizionato5
        ElseIf sconto4 = 0 Then
          sconto4 = Listino.ScontoIncondizionato5
        ElseIf sconto5 = 0 Then
          sconto5 = Listino.ScontoIncondizionato5
        ElseIf sconto6 = 0 Then
          sconto6 = Listino.ScontoIncondizionato5
        ElseIf sconto7 = 0 Then
          sconto7 = Listino.ScontoIncondizionato5
        ElseIf sconto8 = 0 Then
          sconto8 = Listino.ScontoIncondizionato5
        ElseIf sconto9 = 0 Then
          sconto9 = Listino.ScontoIncondizionato5
        ElseIf scontoNC = 0 Then
          scontoNC = Listino.ScontoIncondizionato5
        End If

      End If

      ' prezzo takes only sconto1 to sconto9. prezzoSenzaNonConsiderato follows prezzo step by
      ' step and additionally takes scontoNC at the end.
      Dim prezzo As Decimal = Listino.PrezzoUnitario
      Dim prezzoSenzaNonConsiderato As Decimal = Listino.PrezzoUnitario

      ' A zero unit price skips every step, so both final values stay zero. Each discount applies
      ' to the price already reduced by the earlier ones, not to the starting price.
      If prezzo <> 0 Then
        If sconto1 <> 0 Then
          ' Worked example of the cascade: a price of 100 with sconto1 = 10 and sconto2 = 5 gives
          ' 100 → 90 → 85.5, not 85.
          prezzo = prezzo - (prezzo * sconto1 / 100)
          prezzoSenzaNonConsiderato = prezzo
        End If
        If sconto2 <> 0 Then
          prezzo = prezzo - (prezzo * sconto2 / 100)
          prezzoSenzaNonConsiderato = prezzo
        End If
        If sconto3 <> 0 Then
          prezzo = prezzo - (prezzo * sconto3 / 100)
          prezzoSenzaNonConsiderato = prezzo
        End If
        If sconto4 <> 0 Then
          prezzo = prezzo - (prezzo * sconto4 / 100)
          prezzoSenzaNonConsiderato = prezzo
        End If
        If sconto5 <> 0 Then
          prezzo = prezzo - (prezzo * sconto5 / 100)
          prezzoSenzaNonConsiderato = prezzo
        End If
        If sconto6 <> 0 Then
          prezzo = prezzo - (prezzo * sconto6 / 100)
          prezzoSenzaNonConsiderato = prezzo
        End If
        If sconto7 <> 0 Then
          prezzo = prezzo - (prezzo * sconto7 / 100)
          prezzoSenzaNonConsiderato = prezzo
        End If
        If sconto8 <> 0 Then
          prezzo = prezzo - (prezzo * sconto8 / 100)
          prezzoSenzaNonConsiderato = prezzo
        End If
        If sconto9 <> 0 Then
          prezzo = prezzo - (prezzo * sconto9 / 100)
          prezzoSenzaNonConsiderato = prezzo
        End If
        If scontoNC <> 0 Then
          ' scontoNC only reduces this second value. For example, if the nine slots bring the
          ' price to 50 and scontoNC = 20, ValoreFinaleConNonConsiderato is 40 while
          ' ValoreFinaleReale stays 50.
          prezzoSenzaNonConsiderato = prezzoSenzaNonConsiderato - (prezzoSenzaNonConsiderato * scontoNC / 100)
        End If

      End If

      ' Prezzo is the original unit price, not the discounted one. ValoreFinaleReale excludes
      ' scontoNC, and ValoreFinaleConNonConsiderato includes it.
      Return New ListinoDettagliato With {.Prezzo = Listino.PrezzoUnitario, .Sconto1 = sconto1, .Sconto2 = sconto2, .Sconto3 = sconto3, .Sconto4 = sconto4, .Sconto5 = sconto5, .Sconto6 = sconto6, .Sconto7 = sconto7, .Sconto8 = sconto8, .Sconto9 = sconto9, .ScontoNC = scontoNC, .ValoreFinaleReale = prezzo, .ValoreFinaleConNonConsiderato = prezzoSenzaNonConsiderato}
    Catch ex As Exception
      ' Any failure is logged with the current user and reported to the caller as Nothing rather
      ' than as an exception.
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Takes a product code instead of a product object, loads the product, and delegates to the
  ''' overload that takes FunzioniProdotti.Prodotto, passing every other argument through unchanged.
  ''' It returns True only when the product is found and the overload succeeds. listaScaglioni is
  ''' the caller's own ArrayList, so anything the overload adds to it is visible to the caller.
  ''' </summary>
  Private Function CalcolaScaglioneValiditaAl(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef ChiaveListino As Integer, ByRef listaScaglioni As ArrayList, ByVal singolo As Boolean, ByVal Prodotto As String, ByVal ValiditaAl As Integer, ByVal QuantitaScaglione As Decimal, ByVal Valuta As String, ByVal TipoElemento As String, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByVal codElemento As String, ByVal codClieFatt As String, ByVal CategoriaElemento As String, ByVal CodiceConsorzio As String, ByVal CodiceAssociazione As String, ByVal codFaseLavorazione As String, ByVal RecuperaScontiCategorieProdotti As Boolean, ByVal ForzaCodiceListino As String, ByVal codMagazzino As String, ByVal UM As String, ByVal PrezzoMinimoVendita As Boolean, ByVal ForzaChiaveListino As Integer) As Boolean
    Try
      Dim objFunzioniProdotti As New FunzioniProdotti(Login)
      ' A new FunzioniProdotti is built for each call and reads on the caller's connection and
      ' transaction, so the lookup runs inside the same transaction as the tier calculation.
      Dim objProdotto As FunzioniProdotti.Prodotto = objFunzioniProdotti.PrelevaProdotto(DBdata, DBdataTran, Prodotto, False, False)
      ' A Nothing or blank Codice is treated as "product not found". The thrown message carries
      ' the requested code, so the log shows which product failed.
      If If(objProdotto.Codice, "").Trim = "" Then
        Throw New Exception("er_objProdotto_" & Prodotto)
      End If
      ' A False result from the overload is turned into an exception so that it goes through the
      ' same logging path as a lookup failure.
      If Not (CalcolaScaglioneValiditaAl(DBdata, DBdataTran, ChiaveListino, listaScaglioni, singolo, objProdotto, ValiditaAl, QuantitaScaglione, Valuta, TipoElemento, TipoOrdine, codElemento, codClieFatt, CategoriaElemento, CodiceConsorzio, CodiceAssociazione, codFaseLavorazione, RecuperaScontiCategorieProdotti, ForzaCodiceListino, codMagazzino, UM, PrezzoMinimoVendita, ForzaChiaveListino)) Then
        Throw New Exception("er_CalcolaScaglioneValiditaAl_" & Prodotto)
      End If
      Return True
    Catch ex As Exception
      ' Both failure cases, and any exception raised by the lookup or the overload, are logged
      ' with the current user and end as False, never as a thrown exception.
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

End Class
