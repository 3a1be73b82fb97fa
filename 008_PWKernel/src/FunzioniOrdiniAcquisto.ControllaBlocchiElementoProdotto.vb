' Checks movement blocks on the supplier and the products of purchase orders and sorts each result
' into buckets held in one shared Hashtable keyed by TipoBloccoMov. Each bucket is itself a
' Hashtable keyed by "EL_" plus a supplier code or "PR_" plus a product code, holding ResultBlk
' values. ControllaBlocchiModificheRighe creates the four empty buckets, while the two Sub
' routines expect a caller to pass a table that already holds them and add to it across calls.
' Each check goes through ControllaBloccoMov, and its message decides the bucket: "be_" goes to
' NonModificabibile, "ba_" to ModificaValori, anything else to Avviso. On any exception the shared
' table is replaced by one holding only an Errore entry.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniAcquisto

#Region "Gestione blocchi"

#Region "Controllo blocchi"

#Region "Su Modifica Riga Ordine"

  ''' <summary>
  ''' Controlla i blocchi sulle entrate dei movimenti associati ai movimenti di ordine ed a quelli collegati, in caso vengono presi i valori più alti da tutti i movimenti.
  ''' la funzione suddivide i valori tra aree di entrata impegnate e libere
  ''' </summary>
  ''' <returns>Una Hashtable di Hashtable chiavata sul TipoBloccoMov, che contengono i ResultBlk con i valori e le informazioni complementari</returns>
  Public Function ControllaBlocchiModificheRighe(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction,
                         ByVal Azione As String,
                         ByVal ChiaveTestataOrdine As Integer, ByVal VaTotVA As Decimal) As Hashtable
    Dim Blocchi As New Hashtable
    Try
      Dim Funzioni As New FunzioniPegasoWeb(Login)

      ' Avviso, ModificaValori and NonModificabibile must exist before any Sub below runs, because
      ' those routines read the buckets without checking for Nothing.
      Blocchi.Add(TipoBloccoMov.Avviso, New Hashtable)
      Blocchi.Add(TipoBloccoMov.ModificaValori, New Hashtable)
      Blocchi.Add(TipoBloccoMov.NonModificabibile, New Hashtable)
      Blocchi.Add(TipoBloccoMov.Errore, New Hashtable)
      Select Case Azione
        ' Only these order actions trigger a check. Any other Azione returns the four buckets
        ' still empty.
        Case "inseriscirigaordine", "modificarigaordine", "eliminarigaordine", "creaordineacquistodavendita", "suddividirate"
          If Blocchi(TipoBloccoMov.NonModificabibile).Count = 0 AndAlso Blocchi(TipoBloccoMov.Errore).Count = 0 Then
            ' The check runs at header level for the whole order, with VaTotVA as the order total.
            ' No supplier or product code is given, and no row key or lead value is passed.
            ControllaBlocchi_Valori(DBData, DBDataTran, Blocchi, PosizioneRiga.Testata, "", 0, ChiaveTestataOrdine, 0, VaTotVA, "")
          End If
        Case Else

      End Select

      ControllaBlocchiModificheRighe = Blocchi
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)

      ' After a failure the returned table holds only Errore, so a caller must not assume the
      ' other three buckets are present.
      Blocchi = New Hashtable

      Dim Blocco As New ResultBlk
      Blocco.Messaggi = "er_controllablocchi"
      Dim Errori As New ArrayList
      Errori.Add(Blocco)
      ' Here the Errore value is an ArrayList with a single "er_controllablocchi" ResultBlk, not a
      ' Hashtable as in the normal path.
      Blocchi.Add(TipoBloccoMov.Errore, Errori)
      ControllaBlocchiModificheRighe = Blocchi
    End Try

  End Function

  ''' <summary>
  ''' Controlla lo stato dei blocchi sugli elementi passato in base alla funzione passata, etichetta di testata che contine le informazioni dell'elemento
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub ControllaBlocchi_Elemento(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction,
                          ByRef HashControlli As Hashtable,
                          ByVal FunzioneDaControllare As FunzioniPegasoWeb.BloccoMov_Funzione, PosizioneRighe As PosizioneRiga,
                          ByVal Elemento As String, ByVal ChiaveRiga As Integer, ByVal ChiaveTestata As Integer)
    Try
      Dim Funzioni As New FunzioniPegasoWeb(Login)

      ' These three buckets are the caller's own objects, so every Add below shows up in
      ' HashControlli directly. If the caller passed a table without them, the first ContainsKey
      ' throws and the Catch turns the call into an error result.
      Dim BNonModificabili As Hashtable = HashControlli(TipoBloccoMov.NonModificabibile)
      Dim BModificatoreVal As Hashtable = HashControlli(TipoBloccoMov.ModificaValori)
      Dim BAvviso As Hashtable = HashControlli(TipoBloccoMov.Avviso)

      Dim DatiBS As New ResultBlk

      ' The supplier is resolved in priority order: an explicit Elemento, then a row key, then a
      ' header key. If all are empty or zero, nothing is checked.
      If Elemento <> "" Then
        DatiBS.Parametri = Elemento
        ' A whitespace-only Elemento still sets Parametri, so it gets checked, but Parametri2
        ' stays unset because no name lookup is done.
        If Trim(Elemento) <> "" Then
          ' Parametri2 becomes " - " followed by the RAGIONE field of the an_enti record whose
          ' CODICE equals the trimmed code, for display next to the code.
          DatiBS.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", Trim(Elemento), "CODICE", "RAGIONE", True, Nothing, "") & ""
        End If
      ElseIf ChiaveRiga > 0 Then
        ' Transito reads the row from the in-transit order rows, and Testata reads it from the
        ' saved order rows. Each branch uses its own row type and its own supplier field.
        If PosizioneRighe = PosizioneRiga.Transito Then
          Dim DatiRiga As RigaOrdineInTransito = RecuperaRigaOrdineAcquistoInTransito(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
          ' A key of zero or less means the row was not found. Throwing sends control to the
          ' Catch, so the caller receives an error result instead of a silent skip.
          If DatiRiga.Chiave <= 0 Then
            Throw New Exception("er_RecuperaRigaOrdineAcquistoInTransito_" & ChiaveRiga)
          End If

          ' Only Articolo rows carry a supplier worth checking. For any other row type Parametri
          ' stays empty, and the check below is skipped.
          If DatiRiga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Articolo Then
            DatiBS.Parametri = DatiRiga.CodiceFornitore
            If Trim(DatiRiga.CodiceFornitore) <> "" Then DatiBS.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", Trim(DatiRiga.CodiceFornitore), "CODICE", "RAGIONE", True, Nothing, "") & ""
          End If
        ElseIf PosizioneRighe = PosizioneRiga.Testata Then
          Dim DatiRiga As RigaOrdineAcquisto = RecuperaRigaOrdineAcquisto(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
          If DatiRiga.Chiave <= 0 Then
            Throw New Exception("er_RecuperaRigaOrdineAcquisto_" & ChiaveRiga)
          End If
          If DatiRiga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Articolo Then
            DatiBS.Parametri = DatiRiga.Fornitore
            If Trim(DatiRiga.Fornitore) <> "" Then DatiBS.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", Trim(DatiRiga.Fornitore), "CODICE", "RAGIONE", True, Nothing, "") & ""
          End If
        End If
      ElseIf ChiaveTestata > 0 Then
        Dim DatiTestata As TestataOrdineAcquisto = RecuperaTestataOrdineAcquisto(DBData, DBDataTran, ChiaveTestata)
        If DatiTestata.Chiave <= 0 Then
          Throw New Exception("Er_RecuperaTestataOrdineAcquisto_" & ChiaveTestata)
        End If

        DatiBS.Parametri = DatiTestata.Fornitore
        If Trim(DatiTestata.Fornitore) <> "" Then DatiBS.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", Trim(DatiTestata.Fornitore), "CODICE", "RAGIONE", True, Nothing, "") & ""
      End If

      If DatiBS.Parametri <> "" Then
        ' A supplier already in any bucket is not checked again. This also keeps the Add calls
        ' below from throwing on a duplicate key when the same table is reused across calls.
        If BAvviso.ContainsKey("EL_" & DatiBS.Parametri) = False AndAlso
         BModificatoreVal.ContainsKey("EL_" & DatiBS.Parametri) = False AndAlso
         BNonModificabili.ContainsKey("EL_" & DatiBS.Parametri) = False Then

          DatiBS.Nota = ""
          ' Nota is cleared first so the note for this supplier does not carry over text from an
          ' earlier result.
          DatiBS.Messaggi = Funzioni.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Elemento, FunzioneDaControllare, DatiBS.Parametri, DatiBS.Nota)
          ' Contains is used, not StartsWith, so the prefix may appear anywhere in the message.
          ' Because "be_" is tested before "ba_", a message holding both lands in NonModificabili.
          If DatiBS.Messaggi.Contains("be_") Then
            ' What Clone returns is stored instead of DatiBS itself, so the stored entry is not
            ' the same reference that later code keeps overwriting.
            BNonModificabili.Add("EL_" & DatiBS.Parametri, DatiBS.Clone)
          ElseIf DatiBS.Messaggi.Contains("ba_") Then
            BModificatoreVal.Add("EL_" & DatiBS.Parametri, DatiBS.Clone)
          Else ' avviso
            BAvviso.Add("EL_" & DatiBS.Parametri, DatiBS.Clone)
          End If

        End If
      End If

      ' These assignments put back the same bucket objects under their keys, leaving the table's
      ' contents unchanged by the write-back itself.
      HashControlli(TipoBloccoMov.Avviso) = BAvviso
      HashControlli(TipoBloccoMov.ModificaValori) = BModificatoreVal
      HashControlli(TipoBloccoMov.NonModificabibile) = BNonModificabili
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)

      ' HashControlli is ByRef, so this replaces the caller's table and drops every result
      ' gathered by earlier calls, keeping only the error.
      HashControlli = New Hashtable

      Dim Blocco As New ResultBlk
      Blocco.Messaggi = "er_controllablocchi"
      Dim Blocchi As New ArrayList
      Blocchi.Add(Blocco)
      HashControlli(TipoBloccoMov.Errore) = Blocchi
    End Try
  End Sub

  ''' <summary>
  ''' Controlla lo stato dei blocchi sulle righe passate
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub ControllaBlocchi_ProdottoRigheOrdine(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction,
                           ByRef HashControlli As Hashtable,
                          ByVal FunzioneDaControllare As FunzioniPegasoWeb.BloccoMov_Funzione, PosizioneRighe As PosizioneRiga,
                          ByVal Prodotto As String, ByVal ChiaveRiga As Integer, ByVal ListaChiaviRighe As String,
                          ByVal ChiaveTestata As Integer)
    Try
      Dim Funzioni As New FunzioniPegasoWeb(Login)

      Dim BNonModificabili As Hashtable = HashControlli(TipoBloccoMov.NonModificabibile)
      Dim BModificatoreVal As Hashtable = HashControlli(TipoBloccoMov.ModificaValori)
      Dim BAvviso As Hashtable = HashControlli(TipoBloccoMov.Avviso)

      Dim DatiBS As New ResultBlk

      ' Sources are tried in priority order: explicit Prodotto, single row key, comma list of row
      ' keys (ListaChiaviRighe), then every row of the order header. Only the first non-empty
      ' source is used.
      If Prodotto <> "" Then
        DatiBS.Parametri = Prodotto
        DatiBS.Nota = ""
        ' A product already present in any bucket is not checked again, which also keeps Add
        ' from throwing on a duplicate key.
        If BAvviso.ContainsKey("PR_" & DatiBS.Parametri) = False AndAlso
         BModificatoreVal.ContainsKey("PR_" & DatiBS.Parametri) = False AndAlso
         BNonModificabili.ContainsKey("PR_" & DatiBS.Parametri) = False Then
          DatiBS.Messaggi = Funzioni.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare,
                        DatiBS.Parametri, DatiBS.Nota)
          If DatiBS.Messaggi.Contains("be_") Then
            BNonModificabili.Add("PR_" & DatiBS.Parametri, DatiBS.Clone)
          ElseIf DatiBS.Messaggi.Contains("ba_") Then
            BModificatoreVal.Add("PR_" & DatiBS.Parametri, DatiBS.Clone)
          Else ' avviso
            BAvviso.Add("PR_" & DatiBS.Parametri, DatiBS.Clone)
          End If
        End If
      ElseIf ChiaveRiga > 0 Then


        ' In the single-row case Parametri is set only when the row is an Articolo and its product
        ' is not yet in any bucket. Otherwise it stays empty, and the check after the If is
        ' skipped.
        If PosizioneRighe = PosizioneRiga.Transito Then
          Dim DatiRiga As RigaOrdineInTransito = RecuperaRigaOrdineAcquistoInTransito(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
          If DatiRiga.Chiave <= 0 Then
            Throw New Exception("er_RecuperaRigaOrdineAcquistoInTransito_" & ChiaveRiga)
          End If
          If DatiRiga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Articolo AndAlso
           BAvviso.ContainsKey("PR_" & DatiRiga.Prodotto) = False AndAlso
           BModificatoreVal.ContainsKey("PR_" & DatiRiga.Prodotto) = False AndAlso
           BNonModificabili.ContainsKey("PR_" & DatiRiga.Prodotto) = False Then
            DatiBS.Parametri = DatiRiga.Prodotto
          End If
        ElseIf PosizioneRighe = PosizioneRiga.Testata Then
          Dim DatiRiga As RigaOrdineAcquisto = RecuperaRigaOrdineAcquisto(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
          If DatiRiga.Chiave <= 0 Then
            Throw New Exception("er_RecuperaRigaOrdineAcquisto_" & ChiaveRiga)
          End If
          If DatiRiga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Articolo AndAlso
           BAvviso.ContainsKey("PR_" & DatiRiga.Prodotto) = False AndAlso
           BModificatoreVal.ContainsKey("PR_" & DatiRiga.Prodotto) = False AndAlso
           BNonModificabili.ContainsKey("PR_" & DatiRiga.Prodotto) = False Then
            DatiBS.Parametri = DatiRiga.Prodotto
          End If
        End If

        ' se è già nelle categorie sto tranquillo
        If DatiBS.Parametri <> "" Then
          DatiBS.Nota = ""
          DatiBS.Messaggi = Funzioni.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare,
                        DatiBS.Parametri, DatiBS.Nota)
          If DatiBS.Messaggi.Contains("be_") Then
            BNonModificabili.Add("PR_" & DatiBS.Parametri, DatiBS.Clone)
          ElseIf DatiBS.Messaggi.Contains("ba_") Then
            BModificatoreVal.Add("PR_" & DatiBS.Parametri, DatiBS.Clone)
          Else ' avviso
            BAvviso.Add("PR_" & DatiBS.Parametri, DatiBS.Clone)
          End If
        End If

      ElseIf ListaChiaviRighe <> "" Then

        If PosizioneRighe = PosizioneRiga.Transito Then
          Dim DatiRighe As ArrayList = RecuperaRigheOrdineAcquistoInTransitoDaChiaviRighe(DBData, DBDataTran, ListaChiaviRighe, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
          ' If the list contains the same product twice, the first occurrence is classified and
          ' the second is skipped by the ContainsKey test.
          For Each Dato As RigaOrdineInTransito In DatiRighe
            If Dato.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Articolo AndAlso
             BAvviso.ContainsKey("PR_" & Dato.Prodotto) = False AndAlso
             BModificatoreVal.ContainsKey("PR_" & Dato.Prodotto) = False AndAlso
             BNonModificabili.ContainsKey("PR_" & Dato.Prodotto) = False Then
              ' DatiBS is reused for every row in the loop, which is why each bucket receives what
              ' Clone returns rather than DatiBS.
              DatiBS.Parametri = Dato.Prodotto
              DatiBS.Nota = ""
              DatiBS.Messaggi = Funzioni.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare,
                            DatiBS.Parametri, DatiBS.Nota)
              If DatiBS.Messaggi.Contains("be_") Then
                BNonModificabili.Add("PR_" & DatiBS.Parametri, DatiBS.Clone)
                ' The first "be_" result ends the loop, and the remaining rows are not checked.
                ' For example, with rows for products A (ba_), B (be_) and C, A goes to
                ' ModificaValori, B goes to NonModificabili, and C is never looked at.
                Exit For
              ElseIf DatiBS.Messaggi.Contains("ba_") Then
                BModificatoreVal.Add("PR_" & DatiBS.Parametri, DatiBS.Clone)
              Else ' avviso
                BAvviso.Add("PR_" & DatiBS.Parametri, DatiBS.Clone)
              End If
            End If
          Next
        ElseIf PosizioneRighe = PosizioneRiga.Testata Then
          ' This is the same loop as the Transito branch, but it reads saved order rows by their
          ' keys. It keeps the same Articolo filter, the same skip of already-classified products,
          ' and the same stop on "be_".
          Dim DatiRiga As ArrayList = RecuperaRigheOrdineAcquistoDaChiaviRighe(DBData, DBDataTran, ListaChiaviRighe, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
          For Each Dato As RigaOrdineAcquisto In DatiRiga
            If Dato.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Articolo AndAlso
             BAvviso.ContainsKey("PR_" & Dato.Prodotto) = False AndAlso
             BModificatoreVal.ContainsKey("PR_" & Dato.Prodotto) = False AndAlso
             BNonModificabili.ContainsKey("PR_" & Dato.Prodotto) = False Then
              DatiBS.Parametri = Dato.Prodotto
              DatiBS.Nota = ""
              DatiBS.Messaggi = Funzioni.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare,
                            DatiBS.Parametri, DatiBS.Nota)
              If DatiBS.Messaggi.Contains("be_") Then
                BNonModificabili.Add("PR_" & DatiBS.Parametri, DatiBS.Clone)
                Exit For
              ElseIf DatiBS.Messaggi.Contains("ba_") Then
                BModificatoreVal.Add("PR_" & DatiBS.Parametri, DatiBS.Clone)
              Else ' avviso
                BAvviso.Add("PR_" & DatiBS.Parametri, DatiBS.Clone)
              End If
            End If
          Next
        End If

      ElseIf ChiaveTestata > 0 Then

        Dim DatiRighe As New ArrayList
        ' All rows of the order header are read here, so every product of the order is checked.
        DatiRighe = RecuperaRigheOrdineAcquisto(DBData, DBDataTran, ChiaveTestata, "", False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, 1)
        For Each Dato As RigaOrdineAcquisto In DatiRighe
          ' Unlike the row-based branches, this loop does not filter on TipoRiga, so every
          ' returned row's Prodotto is checked whatever its type.
          If BAvviso.ContainsKey("PR_" & Dato.Prodotto) = False AndAlso
           BModificatoreVal.ContainsKey("PR_" & Dato.Prodotto) = False AndAlso
           BNonModificabili.ContainsKey("PR_" & Dato.Prodotto) = False Then
            DatiBS.Parametri = Dato.Prodotto
            DatiBS.Nota = ""
            DatiBS.Messaggi = Funzioni.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare,
                          DatiBS.Parametri, DatiBS.Nota)
            If DatiBS.Messaggi.Contains("be_") Then
              BNonModificabili.Add("PR_" & DatiBS.Parametri, DatiBS.Clone)
              ' As in the list branches, the first non-modifiable product stops the loop, and
              ' later rows of the order are left unclassified.
              Exit For
            ElseIf DatiBS.Messaggi.Contains("ba_") Then
              BModificatoreVal.Add("PR_" & DatiBS.Parametri, DatiBS.Clone)
            Else ' avviso
              BAvviso.Add("PR_" & DatiBS.Parametri, DatiBS.Clone)
            End If
          End If
        Next

      End If

      ' The same bucket objects are stored back, so the caller sees all products added in this
      ' call together with those from earlier calls.
      HashControlli(TipoBloccoMov.Avviso) = BAvviso
      HashControlli(TipoBloccoMov.ModificaValori) = BModificatoreVal
      HashControlli(TipoBloccoMov.NonModificabibile) = BNonModificabili
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)

      ' The caller's table is replaced with one holding only Errore, so later Sub calls that reuse
      ' this table will fail on the missing buckets and report an error again.
      HashControlli = New Hashtable

      Dim Blocco As New ResultBlk
      Blocco.Messaggi = "er_controllablocchi"
      Dim Blocchi As New ArrayList
      Blocchi.Add(Blocco)
      HashControlli(TipoBloccoMov.Errore) = Blocchi
    End Try
  End Sub

#End Region

#End Region

#End Region

End Class
