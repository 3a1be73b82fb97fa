' Edits, deletes and annotates purchase order rows kept in the transit table dt_ordacq_tran,
' together with the notes, purchase requests and cost activities linked to them. Each public
' operation that takes a connection and transaction does its work inside the caller's transaction.
' On any failure it logs and returns False instead of throwing, and leaves the rollback to the
' caller. The overloads without a connection open one from Login.DBAziendaString, start a
' transaction, call the transactional overload, and commit on success or roll back on failure.
' Updating a row rewrites its columns first, then rebuilds the job-linked requests and automatic
' notes, then refreshes the linked cost activity. Deleting a row cascades through kit components,
' notes, the row itself, request links and the cost activity.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan.TipoOrdine
Imports TelnoVan.TelnoVan.TipoRigaCicloAttivo
Imports TelnoVan.TelnoVan.StatoOrdine
Imports TelnoVan.TelnoVan.TipoRegistro
Imports TelnoVan.TelnoVan.StatoGiacenza
Imports TelnoVan.TelnoVan.StatoConfermaPrezzo
Imports TelnoVan.TelnoVan.TipoDDT
Imports TelnoVan.TelnoVan.TipoFattura
Imports TelnoVan.TelnoVan.TipoDocumento
Imports TelnoVan.TelnoVan.TipoAllegato
Imports TelnoVan.TelnoVan.MatchType
Imports TelnoVan.TelnoVan.VisuAllegati
Imports TelnoVan.TelnoVan.TabellaEsterna
Imports TelnoVan.TelnoVan.StatoConsegna
Imports TelnoVan.TelnoVan.TipoStatistica
Imports TelnoVan.TelnoVan.MostraProgressoCalcoloGiacenza
Imports TelnoVan.TelnoVan.GestioneRigheDaEvadere
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniAcquisto

    ''' <summary>
    ''' Returns True only when every step succeeds. A failing step throws inside the Try, is logged,
    ''' and turns into False. Writes already made stay pending in DBdataTran, so a caller getting
    ''' False must roll back. HashNuoveRichieste is read as job-row key to quantity text, for
    ''' example key 1234 with value "5".
    ''' </summary>
    Public Function ModificaRigaOrdineAcquistoInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                         ByVal ChiaveRiga As Integer, ByVal DataConsegnaRichiesta As Integer, _
                                                         ByVal DataConsegnaConfermata As Integer, ByVal Quantita As Decimal, _
                                                         ByVal UnitaMisura As String, ByVal Prezzo As Decimal, _
                                                         ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, _
                                                         ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, _
                                                         ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, _
                                                         ByVal Sconto9 As Decimal, ByVal ConfermaPrz As TelnoVan.TelnoVan.StatoConfermaPrezzo, _
                                                         ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, _
                                                         ByVal VoceDiCosto As String, _
                                                         ByVal HashNuoveRichieste As Hashtable, ByVal DescProdotto As String, ByVal Magazzino As String, _
                                                         ByVal CodiceIVA As String, ByVal CentroDiCosto As String, _
                                                         ByVal Kkit As Integer) As Boolean
        'se nel tablet assegno il prezzo a zero (commessa) voglio aggiornare la riga in transito ma non voglio aggiornare la riga in dt_ordacq

        Try
            ' DatiRiga is read before the update. Later steps therefore use the stored type,
            ' product, currency and production line. The requests keep the stored unit, while
            ' the cost record takes the UnitaMisura argument.
            Dim DatiRiga As RigaOrdineInTransito = RecuperaRigaOrdineAcquistoInTransito(DBdata, DBdataTran, ChiaveRiga, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            ' The stored TipoRiga is passed rather than one taken from the caller, so the forced
            ' quantity of 1 in the update depends on what the row already is.
            If Not ModificaRigaOrdineAcquistoInTransito_Dati(DBdata, DBdataTran, ChiaveRiga, DatiRiga.TipoRiga, DataConsegnaRichiesta, DataConsegnaConfermata, Quantita, UnitaMisura, _
                            Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, _
                            Sconto8, Sconto9, ConfermaPrz, Riferimenti, DataRiferimenti, _
                            VoceDiCosto, DescProdotto, Magazzino, CodiceIVA, CentroDiCosto, Kkit) Then
                Throw New Exception("er_ModificaRigaOrdineAcquistoInTransito_Dati")
            End If

            ' Requests and automatic notes are rebuilt only for Nomenclatura rows that carry a job
            ' code. Other row types, and Nomenclatura rows with an empty CodiceCommessa, skip
            ' straight to the cost activity step.
            If DatiRiga.TipoRiga = TipoRigaCicloAttivo.Nomenclatura Then
                If DatiRiga.CodiceCommessa <> "" Then
                    ' Notes are read back from the database here, not taken from DatiRiga, so the
                    ' list reflects the row after the update.
                    Dim ListaNoteRiga As ArrayList = PrelevaNoteRigaInTransito(DBdata, DBdataTran, ChiaveRiga, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    If ListaNoteRiga.Count > 0 Then
                        'mi guardo se ci sono note automatiche (commessa) che devo eliminare
                        For Each NotaRiga As FunzioniCommenti.Nota In ListaNoteRiga
                            ' Only Automatica1 and Automatica2 notes are removed, because the loop
                            ' below writes those two kinds again for each new request. User notes
                            ' and the other note types are kept.
                            If NotaRiga.CampiCodice.Item("TIPONOTA") = FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto.Automatica1 _
                                OrElse NotaRiga.CampiCodice.Item("TIPONOTA") = FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto.Automatica2 Then

                                If Not EliminaNotaRigaInTransito(DBdata, DBdataTran, NotaRiga.Chiave) Then
                                    Throw New Exception("er_EliminaNotaRigaOrdine")
                                End If

                            End If
                        Next
                    End If

                    Dim objFunzioniCommessa As New FunzioniCommessa(Login)
                    Dim objFunzioniRichieste As New FunzioniRichieste(Login)
                    Dim ListaRichiesteRighe As ArrayList

                    ' All existing request links of this row are gathered with order key 0 and
                    ' type OrdineAcquisto, the same values used when the links are recreated
                    ' below. The row therefore ends up linked only to the requests in
                    ' HashNuoveRichieste.
                    ListaRichiesteRighe = objFunzioniRichieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, ChiaveRiga, 0, TelnoVan.TelnoVan.TipoOrdine.OrdineAcquisto)
                    If ListaRichiesteRighe.Count > 0 Then
                        For Each RicReg As FunzioniRichieste.RichiestaRigaOrdineLegame In ListaRichiesteRighe
                            ' The request is loaded before its link is removed, and its key is
                            ' then used for EliminaRichiesta.
                            Dim Richiesta As FunzioniRichieste.Richiesta = objFunzioniRichieste.RecuperaRichiesta(DBdata, DBdataTran, RicReg.ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

                            ' The link is deleted before the request, so by the time
                            ' EliminaRichiesta runs this row no longer references it.
                            If Not objFunzioniRichieste.EliminaRichiestaRigaOrdineLegame(DBdata, DBdataTran, RicReg.ChiaveRichiesta, RicReg.ChiaveRigaOrdine, _
                                                                                          RicReg.ChiaveOrdine, RicReg.TipoOrdine, RicReg.Competenza, True) Then
                                Throw New Exception("er_EliminaRichiestaRigaOrdineLegame")
                            End If

                            If Not objFunzioniRichieste.EliminaRichiesta(DBdata, DBdataTran, Richiesta.Chiave, True) Then
                                Throw New Exception("er_EliminaRichiesta")
                            End If
                        Next

                    End If

                    ' Iterating the Hashtable yields DictionaryEntry items, accessed late-bound
                    ' through key and value. Entries whose value is empty, or parses to zero or
                    ' less, are skipped. A value that Decimal.Parse cannot read under the current
                    ' culture throws, and the method returns False.
                    For Each Richiesta As Object In HashNuoveRichieste
                        If Richiesta.value & "" <> "" AndAlso Decimal.Parse(Richiesta.value) > 0 Then
                            ' The new request uses the product and unit stored on the row, not the
                            ' UnitaMisura argument, and the entry key converted with CInt as the
                            ' job row. For an entry of 1234 with "5", this asks for 5 units on job
                            ' row 1234 under the row's job code.
                            Dim Chiave As Integer = objFunzioniRichieste.InserisciRichiestaDaCommessa(DBdata, DBdataTran, DatiRiga.Prodotto, DatiRiga.UnitaMisura, _
                                                                                                      Decimal.Parse(Richiesta.value), CInt(Richiesta.key), DatiRiga.CodiceCommessa, "")

                            ' A key of zero or less is how InserisciRichiestaDaCommessa reports
                            ' that no request was created.
                            If Chiave <= 0 Then
                                Throw New Exception("er_InserisciRichiestaDaCommessa")
                            End If

                            ' The link ties the new request to this transit row for the same
                            ' parsed quantity. It also carries the production line stored on the
                            ' row and the DataConsegnaRichiesta argument as its date.
                            If Not objFunzioniRichieste.InserisciRichiesteRigheOrdiniLegami(DBdata, DBdataTran, Chiave, 0, TelnoVan.TelnoVan.TipoOrdine.OrdineAcquisto, _
                                                                                            ChiaveRiga, Decimal.Parse(Richiesta.value), DatiRiga.LineaProduzione, _
                                                                                            DataConsegnaRichiesta, 0, 0, 0, 0, 0, 0) Then
                                Throw New Exception("er_InserisciRichiesteRigheOrdiniLegami")
                            End If

                            ' The job row detail supplies CodiceCompleto, which becomes the whole
                            ' text of the first automatic note (Automatica1).
                            Dim UnaRigaCommessa As FunzioniCommessa.DettaglioRigaCommessa = objFunzioniCommessa.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, Richiesta.key)
                            Dim Nota As String = UnaRigaCommessa.CodiceCompleto

                            If Not InserisciNotaRigaInTransito(DBdata, DBdataTran, ChiaveRiga, Nota, FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto.Automatica1, False) Then
                                Throw New Exception("er_InserisciNotaRigaInTransito")
                            End If

                            'aggiunsgo una nota automatica
                            'la prima dice quant'è la richiesta nella commessa
                            'richiesta di xxx pezzi fatta da xxxx il xxxxxx per il componente XXXXXXXXX
                            Nota = "Richiesta di " & Decimal.Parse(Richiesta.value).ToString("N2") & " pezzi fatta da " & Login.DescrizioneUtente & _
                                " il " & DateTime.Now.ToString("dd/MM/yyyy") & " per il componente " & UnaRigaCommessa.CodiceCompleto
                            ' The quantity is formatted with N2 in the current culture, so a value
                            ' of "5" appears as 5.00 or 5,00 depending on the culture. The date is
                            ' today's, in day/month/year form.
                            If Not InserisciNotaRigaInTransito(DBdata, DBdataTran, ChiaveRiga, Nota, FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto.Automatica2, False) Then
                                Throw New Exception("er_InserisciNotaRigaInTransito")
                            End If
                        End If
                    Next

                End If
            End If

            ' UsaDitta starts as True and is replaced only when the GestioneCespiti parameters
            ' hold a non-empty USADITTA. Boolean.Parse accepts True or False in any letter case.
            ' Any other text throws, and the method returns False.
            If DatiRiga.TipoRiga = TipoRigaCicloAttivo.Nomenclatura OrElse DatiRiga.TipoRiga = TipoRigaCicloAttivo.Attrezzature Then
                'se era un costo sostenuto devo modificare sempre in costi sostenuti
                Dim FC As New FunzioniCespiti(Login)
                Dim UsaDitta As Boolean = True
                Dim P As System.Collections.Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneCespiti", "", True)
                If P.ContainsKey("USADITTA") AndAlso P("USADITTA") <> "" Then
                    UsaDitta = Boolean.Parse(P("USADITTA"))
                End If

                ' The activity is looked up by the transit row key with cost type Acquisto and -1
                ' as the order key. A key of zero or less means no activity is linked, and then
                ' nothing is changed.
                Dim AttivitaLegata As FunzioniCespiti.AttivitaOrdine = FC.RecuperaAttivitaOrdineDaChiaveOrdine(DBdata, DBdataTran, FunzioniCespiti.TipoCosto.Acquisto, -1, ChiaveRiga, UsaDitta)

                If AttivitaLegata.Chiave > 0 Then
                    ' The gross amount is the undiscounted Prezzo argument; the Sconto values are
                    ' not applied here. Today's date is passed to CambioValuta as a yyyyMMdd
                    ' integer to convert from the company currency to the row's stored currency,
                    ' and its result becomes the net amount.
                    Dim LordoValuta As Decimal = Prezzo
                    Dim Cambio As New Decimal(0)
                    Dim NettoValuta As Decimal = New Decimal(Utility.CambioValuta(DBdata, DBdataTran, Login.ValutaAzienda, DatiRiga.Valuta, CInt(Now.ToString("yyyyMMdd")), LordoValuta, Cambio))
                    ' For Attrezzature the row stores quantity 1, so the cost record gets 1 as
                    ' well. The unit is the one now stored on the row.
                    If DatiRiga.TipoRiga = TipoRigaCicloAttivo.Attrezzature Then Quantita = 1
                    Dim UM As String = UnitaMisura

                    ' When the row is already in the company currency, the rate handed to the
                    ' activity is forced to 1, whatever Cambio holds after the conversion call.
                    If DatiRiga.Valuta = Login.ValutaAzienda Then Cambio = 1

                    ' The case-file fields, TipoCosto, Analizzato and Manuale are copied unchanged
                    ' from the existing activity. Only the order reference is rewritten: -1 as
                    ' order key and the row key as text. The amounts, currency, rate, unit and
                    ' quantity come from this update.
                    If Not FC.ModificaAttivitaOrdine(DBdata, DBdataTran, AttivitaLegata.Chiave, _
                        AttivitaLegata.TipoCosto, AttivitaLegata.Cespite, AttivitaLegata.ChiavePratica, _
                        AttivitaLegata.ChiaveAttivitaPratica, AttivitaLegata.NumeroPratica, _
                        AttivitaLegata.DataPratica, AttivitaLegata.OggettoPratica, AttivitaLegata.TipoCostoPratica, _
                        -1, CStr(ChiaveRiga), "", 0, "", NettoValuta, DatiRiga.Valuta, Cambio, LordoValuta, UM, Quantita, AttivitaLegata.Analizzato, AttivitaLegata.Manuale, UsaDitta) Then

                        ' The activity key is added to the message so the log shows which activity
                        ' failed.
                        Throw New Exception("Er_ModificaAttivitaOrdine_" & AttivitaLegata.Chiave)
                    End If

                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the editable columns of one dt_ordacq_tran row with a single UPDATE, stamping
    ''' PWDATA with the server timestamp. Returns False, after logging, when the statement fails or
    ''' does not touch exactly one row.
    ''' </summary>
    Private Function ModificaRigaOrdineAcquistoInTransito_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                                    ByVal ChiaveRiga As Integer, ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, _
                                                         ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer, _
                                                         ByVal Quantita As Decimal, ByVal UnitaMisura As String, ByVal Prezzo As Decimal, _
                                                         ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, _
                                                         ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, _
                                                         ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, _
                                                         ByVal Sconto9 As Decimal, ByVal ConfermaPrz As TelnoVan.TelnoVan.StatoConfermaPrezzo, _
                                                         ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, _
                                                         ByVal VoceDiCosto As String, ByVal DescProdotto As String, ByVal Magazzino As String, _
                                                         ByVal CodiceIVA As String, ByVal CentroDiCosto As String, _
                                                         ByVal Kkit As Integer) As Boolean

        Try
            ' Attrezzature and CentroLavoro rows are stored with quantity 1 regardless of the
            ' argument. Because Quantita is ByVal, the caller's own variable keeps its value.
            If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Attrezzature OrElse TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.CentroLavoro Then
                Quantita = 1
            End If

            ' The SQL has three ? placeholders: PWUTENTE, PWPROGRAMMA and MAGAZZINO. ODBC binds
            ' them by position, not by the names given to AddWithValue, so the Parameters must be
            ' added in that same order. Any new ? needs its parameter inserted at the matching
            ' position.
            Dim strSQL As String = "UPDATE dt_ordacq_tran"
            strSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            strSQL &= " PWUTENTE=?,"
            strSQL &= " PWPROGRAMMA=?,"
            strSQL &= " DATACONSEGNARICHIESTA=" & DataConsegnaRichiesta & ","
            strSQL &= " DATACONSEGNACONFERMATA=" & DataConsegnaConfermata & ","
            ' Numbers are rounded to six decimals and any comma is turned into a dot, so the
            ' literal reads the same under any culture. For example, 12.3456789 becomes 12.345679,
            ' and under an Italian culture "12,345679" becomes "12.345679".
            strSQL &= " QUANTITA=" & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            ' Text values go through Utility.ValidateString with MatchType.Stringa before being
            ' placed between single quotes.
            strSQL &= " UM='" & Utility.ValidateString(UnitaMisura & "", TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            strSQL &= " PREZZO=" & Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
            strSQL &= " SCONTO1=" & Math.Round(Sconto1, 6).ToString.Replace(",", ".") & ","
            strSQL &= " SCONTO2=" & Math.Round(Sconto2, 6).ToString.Replace(",", ".") & ","
            strSQL &= " SCONTO3=" & Math.Round(Sconto3, 6).ToString.Replace(",", ".") & ","
            strSQL &= " SCONTO4=" & Math.Round(Sconto4, 6).ToString.Replace(",", ".") & ","
            strSQL &= " SCONTO5=" & Math.Round(Sconto5, 6).ToString.Replace(",", ".") & ","
            strSQL &= " SCONTO6=" & Math.Round(Sconto6, 6).ToString.Replace(",", ".") & ","
            strSQL &= " SCONTO7=" & Math.Round(Sconto7, 6).ToString.Replace(",", ".") & ","
            strSQL &= " SCONTO8=" & Math.Round(Sconto8, 6).ToString.Replace(",", ".") & ","
            strSQL &= " SCONTO9=" & Math.Round(Sconto9, 6).ToString.Replace(",", ".") & ","
            ' The price confirmation state is stored as the integer value of the
            ' StatoConfermaPrezzo enum in PREZZODADEFINIRE.
            strSQL &= " PREZZODADEFINIRE=" & CInt(ConfermaPrz) & ","
            strSQL &= " RIFERIMENTI='" & Utility.ValidateString(Riferimenti & "", TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            strSQL &= " DATARIFERIMENTI=" & DataRiferimenti & ","
            strSQL &= " VOCEDICOSTO='" & Utility.ValidateString(VoceDiCosto & "", TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            strSQL &= " CENTRODICOSTO='" & Utility.ValidateString(CentroDiCosto & "", TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            strSQL &= " DESCPRODOTTO='" & Utility.ValidateString(DescProdotto, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            strSQL &= " MAGAZZINO=?,"
            strSQL &= " CODICEIVA='" & Utility.ValidateString(CodiceIVA, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            strSQL &= " KKIT=" & Kkit
            strSQL &= " WHERE CHIAVE=" & ChiaveRiga

            Dim CMD As OdbcCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            CMD.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            CMD.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            CMD.Parameters.AddWithValue("MAGAZZINO", Magazzino & "")
            ' Zero affected rows, as happens for a key that does not exist, counts as a failure,
            ' and so does more than one.
            If CMD.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaRigaOrdineAcquistoInTransito")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes a transit row and everything that hangs off it as one unit. The transaction is
    ''' committed only if the whole cascade succeeds, and any failure rolls it all back. Finally
    ''' closes the connection on both paths.
    ''' </summary>
    Public Function EliminaRigaOrdineAcquistoInTransito(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBTrans As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBTrans = DBdata.BeginTransaction()

            If Not EliminaRigaOrdineAcquistoInTransito(DBdata, DBTrans, Chiave) Then
                Throw New Exception("er_EliminaRigaOrdineAcquistoInTransito")
            End If

            DBTrans.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            If Not (DBTrans Is Nothing) Then DBTrans.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works in the caller's transaction, in this order: read the row, delete kit components,
    ''' delete notes, delete the row, remove request links, remove the cost activity. Steps already
    ''' done are not undone on a later failure; the caller's rollback handles that.
    ''' </summary>
    Public Function EliminaRigaOrdineAcquistoInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer) As Boolean
        Try
            Dim DatiRiga As RigaOrdineInTransito = RecuperaRigaOrdineAcquistoInTransito(DBdata, DBdataTran, ChiaveRiga, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            ' A key of zero or less on the returned row means it was not found, so nothing is
            ' deleted.
            If DatiRiga.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaOrdineAcquistoInTransito")
            End If

            ' A row whose KKit equals its own key is treated as a kit head, and the rows linked to
            ' it are deleted first by recursion. A linked row whose KKit differs from its own key
            ' fails this test and does not recurse further. For example, a row with key 51 and
            ' KKit 50 stops there.
            If DatiRiga.KKit > 0 AndAlso DatiRiga.KKit = DatiRiga.Chiave Then
                'elimino i componenti collegati nel KKit
                Dim ElencoKit As ArrayList = RecuperaRigheInTransitoCollegateKKit(DBdata, DBdataTran, DatiRiga.Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                ' Nothing signals that the linked rows could not be read, while an empty list just
                ' means the kit has no components.
                If ElencoKit Is Nothing Then
                    Throw New Exception("er_RecuperaRigheInTransitoCollegateKKit_" & DatiRiga.Chiave)
                Else
                    For Each UnaRigaInTransito As RigaOrdineInTransito In ElencoKit
                        If Not EliminaRigaOrdineAcquistoInTransito(DBdata, DBdataTran, UnaRigaInTransito.Chiave) Then
                            Throw New Exception("er_EliminaRigaOrdineAcquistoInTransito_" & UnaRigaInTransito.Chiave)
                        End If
                    Next
                End If
            End If

            ' The notes come from DatiRiga and are deleted before the row, so no note is left
            ' pointing at a missing row.
            If Not (DatiRiga.ListaNote Is Nothing) Then
                For Each Nota As FunzioniCommenti.Nota In DatiRiga.ListaNote
                    If Not EliminaNotaRigaInTransito(DBdata, DBdataTran, Nota.Chiave) Then
                        Throw New Exception("er_EliminaNotaRigaInTransito_" & Nota.Chiave)
                    End If
                Next
            End If

            Dim CmpWhere As New Specialized.StringCollection
            CmpWhere.Add("CHIAVE=" & ChiaveRiga)

            ' DeleteRecord must report exactly one deleted row. Otherwise the method fails and the
            ' caller's rollback restores the notes and kit rows removed above.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordacq_tran", CmpWhere, True) <> 1 Then
                Throw New Exception("er_EliminaRigaOrdineAcquistoInTransito")
            End If

            'se avevo fatto una richiesta, elimino anche quella
            Dim objFunzioniRichieste As New FunzioniRichieste(Login)
            Dim ListaRichiesteRighe As ArrayList

            ' Links are looked up with order key 0 and type OrdineAcquisto, the same values used
            ' when they were created during the update.
            ListaRichiesteRighe = objFunzioniRichieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, ChiaveRiga, 0, TelnoVan.TelnoVan.TipoOrdine.OrdineAcquisto)
            For Each RicReg As FunzioniRichieste.RichiestaRigaOrdineLegame In ListaRichiesteRighe
                'elimino il legame e comunque provo a cancellarmi la richiesta
                'se la richiesta è ancora valida rimane I legame viene cancellato
                Dim Richiesta As FunzioniRichieste.Richiesta = objFunzioniRichieste.RecuperaRichiesta(DBdata, DBdataTran, RicReg.ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

                If Not objFunzioniRichieste.EliminaRichiestaRigaOrdineLegame(DBdata, DBdataTran, RicReg.ChiaveRichiesta, RicReg.ChiaveRigaOrdine, _
                                                                              RicReg.ChiaveOrdine, RicReg.TipoOrdine, RicReg.Competenza, True) Then
                    Throw New Exception("er_EliminaRichiestaRigaOrdineLegame")
                End If

                'il compito di eliminaRichiesta è eliminare la richiesta solo se non ha piu' legami
                If Not objFunzioniRichieste.EliminaRichiesta(DBdata, DBdataTran, Richiesta.Chiave, True) Then
                    Throw New Exception("er_EliminaRichiesta")
                End If
            Next

            '2020-05.19 se piego legata avevo caricato una attivita_ordine_analisi_costi di fornitore la devo togliere,
            'non so se mi hanno lasciato altre righe legate e perdo il legame. posso cmq recuperare il costo togliendo un po' di avanzamento
            'eliminazione associazione a pratiche di costi sostenuti
            Dim FC As New FunzioniCespiti(Login)
            ' UsaDitta is resolved from the GestioneCespiti parameters as in the update, and the
            ' same parameter dictionary P is also passed to EliminaAttivitaOrdine.
            Dim UsaDitta As Boolean = True
            Dim P As System.Collections.Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneCespiti", "", True)
            If P.ContainsKey("USADITTA") AndAlso P("USADITTA") <> "" Then
                UsaDitta = Boolean.Parse(P("USADITTA"))
            End If

            ' A row with no linked activity (key zero or less) is not an error, and the method
            ' still returns True.
            Dim AttivitaLegata As FunzioniCespiti.AttivitaOrdine = FC.RecuperaAttivitaOrdineDaChiaveOrdine(DBdata, DBdataTran, FunzioniCespiti.TipoCosto.Acquisto, -1, ChiaveRiga, UsaDitta)
            If AttivitaLegata.Chiave > 0 Then
                If Not FC.EliminaAttivitaOrdine(DBdata, DBdataTran, AttivitaLegata.Chiave, UsaDitta, P) Then
                    Throw New Exception("Er_EliminaAttivitaOrdine")
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds one note to a transit row in its own transaction. The Boolean named Chiave holds the
    ''' success flag of the transactional overload, not a key.
    ''' </summary>
    Public Function InserisciNotaRigaInTransito(ByVal ChiaveRiga As Integer, ByVal Nota As String, ByVal TipoNota As FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto, ByVal RiportaNotaSuOrdine As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBTrans As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBTrans = DBdata.BeginTransaction()

            Dim Chiave As Boolean = InserisciNotaRigaInTransito(DBdata, DBTrans, ChiaveRiga, Nota, TipoNota, RiportaNotaSuOrdine)
            If Not Chiave Then
                Throw New Exception("er_InserisciNotaRigaInTransito")
            End If

            DBTrans.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            If DBTrans IsNot Nothing Then DBTrans.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds the key fields for a new record in dt_ordacq_tran_note. CHIAVERIGA links the note to
    ''' the row, and the note kind is stored as a numeric TIPONOTA code.
    ''' </summary>
    Public Function InserisciNotaRigaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal Nota As String, ByVal TipoNota As FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto, ByVal RiportaNotaSuOrdine As Boolean) As Boolean
        Try
            Dim objFunzioniCommenti As New FunzioniCommenti(Login)
            Dim CampiCodice As New Hashtable

            CampiCodice.Add("CHIAVERIGA", ChiaveRiga)

            ' The codes are Utente 1, Automatica1 2, Automatica2 3, Automatica3 4 and
            ' RiportataDalProdotto 5. Any other enum value leaves TIPONOTA out of the record.
            If TipoNota = FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto.Utente Then
                CampiCodice.Add("TIPONOTA", 1)
            ElseIf TipoNota = FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto.Automatica1 Then
                CampiCodice.Add("TIPONOTA", 2)
            ElseIf TipoNota = FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto.Automatica2 Then
                CampiCodice.Add("TIPONOTA", 3)
            ElseIf TipoNota = FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto.Automatica3 Then
                CampiCodice.Add("TIPONOTA", 4)
            ElseIf TipoNota = FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto.RiportataDalProdotto Then
                CampiCodice.Add("TIPONOTA", 5)
            End If

            ' The flag is stored as the lowercase text "true" or "false".
            CampiCodice.Add("RIPORTASUORDINE", CStr(RiportaNotaSuOrdine.ToString.ToLower))

            Dim Chiave As Integer = objFunzioniCommenti.InserisciNuovoCommento(DBdata, DBdataTran, "dt_ordacq_tran_note", CampiCodice, Nota, True, "", False, "", False)
            ' InserisciNuovoCommento returns the new note key. Zero or less means the insert
            ' failed.
            If Chiave <= 0 Then
                Throw New Exception("er_InserisciNuovoCommento")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Changes one existing note in its own transaction, committing only when the transactional
    ''' overload succeeds.
    ''' </summary>
    Public Function ModificaNotaRigaInTransito(ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal TipoNota As FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto, ByVal RiportaNotaSuOrdine As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBTrans As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBTrans = DBdata.BeginTransaction()

            Dim Res As Boolean = ModificaNotaRigaInTransito(DBdata, DBTrans, ChiaveNota, Nota, TipoNota, RiportaNotaSuOrdine)
            If Not Res Then
                Throw New Exception("er_ModificaNotaRigaInTransito")
            End If

            DBTrans.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            If Not (DBTrans Is Nothing) Then DBTrans.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Unlike the insert, the changed columns are passed as ready-made SQL assignments
    ''' ("COLUMN=value") in a StringCollection. The note key is passed as text. For example,
    ''' Automatica2 with the flag set gives "TIPONOTA=3" and "RIPORTASUORDINE='true'". The same
    ''' TIPONOTA codes as the insert are used, so both paths store matching values.
    ''' </summary>
    Public Function ModificaNotaRigaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal TipoNota As FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto, ByVal RiportaNotaSuOrdine As Boolean) As Boolean
        Try
            Dim objFunzioniCommenti As New FunzioniCommenti(Login)
            Dim CampiCodice As New Specialized.StringCollection

            If TipoNota = FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto.Utente Then
                CampiCodice.Add("TIPONOTA=" & 1)
            ElseIf TipoNota = FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto.Automatica1 Then
                CampiCodice.Add("TIPONOTA=" & 2)
            ElseIf TipoNota = FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto.Automatica2 Then
                CampiCodice.Add("TIPONOTA=" & 3)
            ElseIf TipoNota = FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto.Automatica3 Then
                CampiCodice.Add("TIPONOTA=" & 4)
            ElseIf TipoNota = FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto.RiportataDalProdotto Then
                CampiCodice.Add("TIPONOTA=" & 5)
            End If

            CampiCodice.Add("RIPORTASUORDINE='" & RiportaNotaSuOrdine.ToString.ToLower & "'")

            Dim Res As Boolean = objFunzioniCommenti.ModificaCommento(DBdata, DBdataTran, "dt_ordacq_tran_note", CStr(ChiaveNota), Nota, CampiCodice, False, True)
            If Not Res Then
                Throw New Exception("er_ModificaCommento")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
