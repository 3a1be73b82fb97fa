' Records the stock movements for a supplier delivery note whose goods are triangulated to another
' supplier, re-dates a note's movements when its confirmed arrival date changes, and sets a note's
' acceptance warehouse. The public entry points open their own ODBC connection and transaction,
' delegate to overloads that take the caller's connection and transaction, then commit, or roll
' back if any step reports failure. Internal steps log exceptions and return False without rolling
' back, leaving rollback to whoever opened the transaction. The private helpers take the
' connection and transaction as parameters so they can run inside a caller's transaction.
Option Strict Off
Imports System.Data.Odbc

Partial Public Class FunzioniDDTFornitore

#Region "Inserimento DDT Fornitore"

#Region "Triangolazione"
    ''' <summary>
    ''' Moves one delivery-note line's quantity out of the destination warehouse and loads it into
    ''' the triangulation supplier's external warehouse. Both movements use the same date, unit,
    ''' quantity, cost item and lot header, so the two sides stay paired on the same note line.
    ''' </summary>
    Private Function TriangolazioneMerceFor(ByRef dbDataRead As OdbcConnection, ByRef dbData As OdbcConnection, ByRef dbDataTran As OdbcTransaction, ByVal objDDT As TestataDDTFornitore, ByVal ChiaveRigaDDT As Integer, _
                                            ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, _
                                            ByVal Prodotto As String, ByVal UnitaMisura As String, ByVal Quantita As Decimal, ByVal PrezzoInValutaAzienda As Decimal, _
                                            ByVal VoceDiCosto As String, _
                                            ByVal objGiacLottoDest As FunzioniControlloQualita.GiacenzaLotto, _
                                            ByVal objMagaDestinazione As FunzioniMagazzino.Magazzino, _
                                            ByVal FornitoreTriangolazione As String, ByVal AllaConfermaArrivo As Boolean) As Boolean

        Try

            ' Only article lines are handled, and only when the goods count as arrived: the note
            ' is Normale or ArrivoConfermato, or the call comes from arrival confirmation. Any
            ' other line or state writes nothing and still returns True.
            If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaArticolo AndAlso _
                (objDDT.MaterialeInEntrata = FunzioniDDTFornitore.MaterialeInEntrata.Normale OrElse objDDT.MaterialeInEntrata = FunzioniDDTFornitore.MaterialeInEntrata.ArrivoConfermato OrElse AllaConfermaArrivo) Then

                ' The movement date starts as the note's movement date. It switches to the
                ' effective arrival date only for notes that are not Normale and have an effective
                ' arrival greater than 0. A Normale note keeps DataMovimenti even if an arrival
                ' date is set, and so does an ArrivoConfermato note with arrival 0.
                Dim DataMov As Integer = objDDT.DataMovimenti
                If objDDT.MaterialeInEntrata <> FunzioniDDTFornitore.MaterialeInEntrata.Normale AndAlso objDDT.DataArrivoEffettivo > 0 Then
                    DataMov = objDDT.DataArrivoEffettivo
                End If
                ' The same element type serves as the associated element on both movements and as
                ' the key for looking up the triangulation supplier's warehouse.
                Dim eleAssociato As String = "FORNITORE"

                Dim objFunzioniControlloQualita As New FunzioniControlloQualita(Me.Login)
                Dim objFunzioniMagazzino As New FunzioniMagazzino(Me.Login)

                ' The receiving location is worked out once from the destination warehouse's
                ' default and is passed only to the first movement. The supplier-side load passes
                ' an empty location.
                Dim UbicazioneDefault As String = objFunzioniMagazzino.CalcoloUbiRicezioneDefault(dbDataRead, objMagaDestinazione.Codice, Prodotto, objMagaDestinazione.UbicazioneDefaultRicezione)
                'prelevo dal magazzino in cui sono presenti le merci in conto lavorazione presso terzista
                Dim ChiaveMovimento As Integer = objFunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(dbDataRead, dbData, dbDataTran, objMagaDestinazione, Prodotto, FunzioniMagazzino.ComportamentoCausale.PrelievoPerTerzista, _
                                                                                                                         UnitaMisura, Quantita, PrezzoInValutaAzienda, DataMov, eleAssociato, objDDT.Fornitore, _
                                                                                                                         objDDT.Chiave, ChiaveRigaDDT, objDDT.NumeroDDT, objDDT.DataDDT, TelnoVan.TelnoVan.TipoDDT.DDTFornitore, 0, 0, "", 0, TelnoVan.TelnoVan.TipoOrdine.Nessuno, 0, 0, TelnoVan.TelnoVan.TipoFattura.Immediata, _
                                                                                                                         "", 0, "", 0, 0, VoceDiCosto, ChiaveRigaDDT, objGiacLottoDest.Chiave, objGiacLottoDest.ChiaveTestataLotto, 0, "", "", UbicazioneDefault, 0)
                ' A key of 0 or less means the movement insert failed. Throwing here skips the
                ' supplier side entirely.
                If ChiaveMovimento <= 0 Then
                    Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale_TriangolazioneDDT_" & objDDT.Chiave)
                End If

                'cerco il magazzino del fornitore su cui lavorare
                Dim magaFornitore As String = ""

                ' The supplier's warehouse is looked up by element type and supplier code, with
                ' the destination warehouse code as an extra argument.
                Dim objMaga As FunzioniMagazzino.Magazzino = objFunzioniMagazzino.RecuperaMazzinoDaElementoAssociato(dbData, dbDataTran, eleAssociato, FornitoreTriangolazione, objMagaDestinazione.Codice, False, Nothing)

                ' An empty code means no warehouse is linked to this supplier yet. Creating one
                ' here lets a first triangulation to a new supplier still succeed.
                If objMaga.Codice = "" Then
                    'se il fornitore non ha un magazzino devo crearlo
                    magaFornitore = objFunzioniMagazzino.CreaNuovoMagazzinoEsterno(dbData, dbDataTran, FornitoreTriangolazione)

                    If magaFornitore.Trim = "" Then
                        Throw New Exception("er_CreaNuovoMagazzinoEsterno_" & FornitoreTriangolazione)
                    End If
                Else
                    magaFornitore = objMaga.Codice
                End If


                ' Stays 0 when the destination has no lot record, so the supplier-side load is
                ' then written without a lot stock row.
                Dim ChiaveGiacLottoForinitore As Integer = 0

                Dim RigaGiacenzaLottiFornitore As FunzioniControlloQualita.GiacenzaLotto
                RigaGiacenzaLottiFornitore = Nothing

                ' When the destination stock is lot-tracked, the supplier warehouse needs its own
                ' lot stock row for the same lot header. An existing row is reused; otherwise a
                ' new one is created by copying the destination lot's type, internal and external
                ' lot and product.
                If objGiacLottoDest.Chiave > 0 Then
                    'creo la riga di magazzino per il fornitore
                    RigaGiacenzaLottiFornitore = objFunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(dbData, dbDataTran, objGiacLottoDest.ChiaveTestataLotto, magaFornitore)
                    ' A returned key of 0 means no row exists for this lot header in the supplier
                    ' warehouse.
                    If RigaGiacenzaLottiFornitore.Chiave = 0 Then
                        ChiaveGiacLottoForinitore = objFunzioniControlloQualita.InserisciGiacenzaLotto(dbData, dbDataTran, objGiacLottoDest.ChiaveTestataLotto, objGiacLottoDest.TipoLotto, objGiacLottoDest.LottoInterno, objGiacLottoDest.LottoEsterno, objGiacLottoDest.CodiceProdotto, magaFornitore)
                        If ChiaveGiacLottoForinitore <= 0 Then
                            Throw New Exception("er_InserisciGiacenzaLotto")
                        End If
                    Else
                        ChiaveGiacLottoForinitore = RigaGiacenzaLottiFornitore.Chiave
                    End If

                End If

                'posso effettuare il carico della merce 
                Dim ChiaveMovimentoLavorazione2 As Integer = objFunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(dbDataRead, dbData, dbDataTran, magaFornitore, Prodotto, FunzioniMagazzino.ComportamentoCausale.CaricoComponentiATerzista, _
                                                                                                                                       UnitaMisura, Quantita, 0, DataMov, eleAssociato, objDDT.Fornitore, _
                                                                                                                                       objDDT.Chiave, ChiaveRigaDDT, objDDT.NumeroDDT, objDDT.DataDDT, TelnoVan.TelnoVan.TipoDDT.DDTFornitore, 0, 0, "", 0, TelnoVan.TelnoVan.TipoOrdine.Nessuno, 0, 0, TelnoVan.TelnoVan.TipoFattura.Immediata, _
                                                                                                                                       "", 0, "", 0, 0, VoceDiCosto, ChiaveRigaDDT, ChiaveGiacLottoForinitore, objGiacLottoDest.ChiaveTestataLotto, 0, "", "", "", 0)


                ' The load above goes into the supplier warehouse at price 0, so the stock value
                ' stays on the withdrawal side. It carries the supplier-side lot row key and no
                ' location. A key of 0 or less aborts the whole line.
                If ChiaveMovimentoLavorazione2 <= 0 Then
                    Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale_TriangolazioneDDT_" & objDDT.Chiave)
                End If

            End If

            ' Reached both after both movements succeed and when the line was skipped by the
            ' initial condition.
            TriangolazioneMerceFor = True

        Catch ex As Exception
            ' Any failure is logged and reported as False. Movements already written in this call
            ' remain in dbDataTran until its owner rolls back.
            Utility.LogRecord(ex, Login.Utente)

            TriangolazioneMerceFor = False

        End Try

    End Function

    ''' <summary>
    ''' Stores the triangulation kind, as its integer value, and the triangulation supplier code on
    ''' one delivery-note header.
    ''' </summary>
    Private Function AggiornaInformazioniTrangolazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                                       ByVal KDdtForn As Integer, _
                                                       ByVal Triangolazione As Triangolazione, _
                                                       ByVal FornitoreTriang As String) As Boolean
        Try

            Dim SQL As String = ""

            SQL = "UPDATE dt_ddtfor_head SET"
            SQL = SQL & " TRIANGOLAZIONE = " & CInt(Triangolazione) & ","
            SQL = SQL & " CODICEFORNITORETRIANGOLAZIONE = '" & Utility.ValidateString(FornitoreTriang, TelnoVan.TelnoVan.MatchType.Text) & "'"
            ' The update applies only to headers with an empty or null status that belong to the
            ' current company, or to none. A header with a status set, or owned by another
            ' company, matches no row and so makes the call fail.
            SQL = SQL & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            SQL = SQL & " AND CHIAVE = " & KDdtForn

            Dim Comando As OdbcCommand = Nothing

            ' The command joins the caller's transaction when there is one, so the same helper
            ' works inside or outside a transaction.
            If DBDataTran IsNot Nothing Then
                Comando = New OdbcCommand(SQL, DBData, DBDataTran)
            Else
                Comando = New OdbcCommand(SQL, DBData)
            End If
            ' Fills the single positional ? placeholder for DITTA. Concatenating with "" turns a
            ' Nothing company into an empty string.
            Comando.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")

            ' Exactly one row must change. A missing key or a header excluded by the WHERE filter
            ' gives 0 and is treated as an error.
            If Comando.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_AggiornaInformazioniTrangolazione_" & KDdtForn)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)

            Return False
        End Try

    End Function

#End Region

#Region "Conferma Arrivo Merce"

    ''' <summary>
    ''' Validates the new date, then runs the transactional overload on a fresh connection. It
    ''' commits only if the overload returns True; any other outcome rolls back and returns False.
    ''' </summary>
    Public Function ModificaConfermaArrivo(ByVal KDdtForn As Integer, ByVal NewDataArrivoEff As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            ' The date is checked before any connection is opened, so invalid input costs no
            ' database work.
            If Not Utility.IsDate(NewDataArrivoEff) Then
                Throw New Exception("er_NewDataArrivoEff")
            End If

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            Dim Ris As Boolean = Me.ModificaConfermaArrivo(DBData, DBDataTran, KDdtForn, NewDataArrivoEff)
            If Not Ris Then
                Throw New Exception("er_ModificaConfermaArrivo_" & KDdtForn)
            End If
            ' Commit happens only after every movement and the header update have succeeded inside
            ' the overload.
            DBDataTran.Commit()

            DBData.Close()

            Return Ris

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            ' The transaction is Nothing if the failure came before BeginTransaction, for example
            ' a bad date or a failed Open.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()

            Return False

        Finally
            ' Closes the connection on every path, including early exceptions, without closing it
            ' twice after the normal path.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()

        End Try

    End Function

    ''' <summary>
    ''' Moves every stock movement of the note that still carries the old effective arrival date to
    ''' the new date, then rewrites the header with the new date and marks it ArrivoConfermato.
    ''' </summary>
    Public Function ModificaConfermaArrivo(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KDdtForn As Integer, ByVal NewDataArrivoEff As String) As Boolean

        Try
            Dim ObjFunzioniMag As New FunzioniMagazzino(Login)
            Dim ListaMovimenti As ArrayList = Nothing
            Dim DataDDT As Integer = 0
            Dim objMazzinoAcc As FunzioniMagazzino.Magazzino = Nothing
            Dim objMazzinoOri As FunzioniMagazzino.Magazzino = Nothing
            Dim TestataDDTFornitore As TestataDDTFornitore = Nothing

            Dim objTestataOrdineAcquisto As FunzioniOrdiniAcquisto.TestataOrdineAcquisto = Nothing
            Dim objTestataOrdineContoLavoro As FunzioniOrdiniContoLavoro.TestataOrdineContoLavoro = Nothing

            Dim HshGiacenzaLottiFornitore As New Hashtable
            Dim HshGiacenzaLottiOrdineCliente As New Hashtable
            Dim HshGiacenzaLottiPerCausale As New Hashtable

            Dim KGiacLottMovOrdCli As Integer = 0
            Dim KRigaOrdCli As Integer = 0

            'rileggo la testata del ddt
            TestataDDTFornitore = RecuperaTestataDDTFornitore(DBData, DBDataTran, KDdtForn)
            ' The header is reread inside the transaction. A key of 0 or less means the note was
            ' not found.
            If TestataDDTFornitore.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataDDTFornitore_ " & KDdtForn)
            End If

            ' The stored effective arrival date is the value used to recognise which movements to
            ' re-date, so it must itself be a valid date.
            DataDDT = TestataDDTFornitore.DataArrivoEffettivo
            If Not Utility.IsDate(DataDDT.ToString) Then
                Throw New Exception("er_TestataDDT_DataArrivo_" & DataDDT.ToString)
            End If

            ' A default warehouse must be configured; an empty code aborts the change.
            objMazzinoOri = ObjFunzioniMag.RecuperaInformazioniMazzinoDefault(DBData, DBDataTran)

            If (objMazzinoOri.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaInformazioniMazzinoDefault")
            End If

            ' A note with no lines is treated as an error rather than a no-op.
            Dim ListaRighe As ArrayList = RecuperaRigheDDTFornitore(DBData, DBDataTran, TestataDDTFornitore.Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, False, "", "", "", "")
            If ListaRighe.Count <= 0 Then
                Throw New Exception("er_RecuperaRigheDDTFornitore_" & CStr(TestataDDTFornitore.Chiave))
            End If

            Dim MagaAccettazione_Valorizzato As Boolean = (TestataDDTFornitore.MagaAccettazione & "").Trim <> ""

            ' Movements are fetched per note line by note key, note type and line key. Only those
            ' dated exactly on the old arrival date are changed; movements on any other date keep
            ' their date.
            For Each RigaDDT As RigaDDT In ListaRighe
                ListaMovimenti = ObjFunzioniMag.RecuperaMovimentiMagazzinoDaChiaveRigaDDT(DBData, _
                                                                                          DBDataTran, _
                                                                                          RigaDDT.ChiaveDDT, _
                                                                                          TelnoVan.TelnoVan.TipoDDT.DDTFornitore, _
                                                                                          RigaDDT.Chiave)

                For Each MovimentoMagazzino As FunzioniMagazzino.MovimentoMagazzino In ListaMovimenti

                    If MovimentoMagazzino.Data = DataDDT Then

                        ' Quantity, price, element, lot and warehouse are passed back unchanged,
                        ' so only the date differs.
                        If Not ObjFunzioniMag.ModificaMovimentoMagazzino(DBData, _
                                                                         DBDataTran, _
                                                                         MovimentoMagazzino.Chiave, _
                                                                         MovimentoMagazzino.Quantita, _
                                                                         MovimentoMagazzino.Prezzo, _
                                                                         NewDataArrivoEff, _
                                                                         MovimentoMagazzino.CodiceElemento, _
                                                                         MovimentoMagazzino.ChiaveLotto, _
                                                                         False, _
                                                                         MovimentoMagazzino.Magazzino) Then

                            Throw New Exception("er_ModificaMovimentoMagazzino_" & MovimentoMagazzino.Chiave)
                        End If

                    End If

                Next
            Next

            ' The new date is written both as the effective arrival date and in the date slot
            ' after DataArrivo. The state is set to ArrivoConfermato, and every other header field
            ' is passed back with its reread value.
            If Not ModificaTestataDDTFornitore(DBData, DBDataTran, TestataDDTFornitore.Chiave, TestataDDTFornitore.NumeroDDT, _
                                               TestataDDTFornitore.DataDDT, NewDataArrivoEff, TestataDDTFornitore.ModalitaPagamento, _
                                               TestataDDTFornitore.Cig, TestataDDTFornitore.Cig, TestataDDTFornitore.DataArrivo, _
                                               NewDataArrivoEff, TestataDDTFornitore.NotaSpedizione, MaterialeInEntrata.ArrivoConfermato, _
                                               TestataDDTFornitore.modCons, TestataDDTFornitore.modSped, _
                                               TestataDDTFornitore.DataAccettazione, TestataDDTFornitore.NumeroSpedizione, TestataDDTFornitore.IdTrasporto, _
                                               TestataDDTFornitore.Colli, TestataDDTFornitore.Pallet, TestataDDTFornitore.ColliSfusi, True) Then
                Throw New Exception("er_ModificaTestataDDTFornitore_" & CStr(TestataDDTFornitore.Chiave))
            End If

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

#End Region

#Region "Spostamento merci in accettazione"
    ''' <summary>
    ''' Writes the acceptance warehouse code into MAGAACCETTAZIONE of one note header, selected by
    ''' its key.
    ''' </summary>
    Private Function ImpostaMagazzinoAccettazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                                  ByVal ChiaveDDT As Integer, ByVal MagaAccettazione As String) As Boolean

        Try

            Dim WhereCondition As New Specialized.StringCollection()
            WhereCondition.Add("CHIAVE = " & ChiaveDDT)

            ' The result of SetFlag must be exactly 1. Any other value is raised as an error,
            ' logged, and ends the function without returning True.
            If Utility.SetFlag(DBData, _
                                DBDataTran, _
                                "dt_ddtfor_head", _
                                MagaAccettazione, _
                                "MAGAACCETTAZIONE", _
                                WhereCondition) <> 1 Then
                Throw New Exception("er_ImpostaMagazzinoAccettazione_" & ChiaveDDT)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Function

    ''' <summary>
    ''' Opens a transactional connection plus a second connection with no transaction, passes both
    ''' to the overload, and commits only when that overload returns True.
    ''' </summary>
    Public Function SpostaInAccettazione(ByVal ChiaveDDT As Integer, ByVal MagaAcc As String, ByVal dataAcc As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataRead As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()
            ' Only DBData carries the transaction; DBDataRead is opened on the same connection
            ' string without one.
            DBDataTran = DBData.BeginTransaction

            If Not Me.SpostaInAccettazione(DBData, DBDataTran, DBDataRead, ChiaveDDT, MagaAcc, dataAcc) Then
                Throw New Exception("er_SpostaInAccettazione_" & ChiaveDDT)
            End If

            DBDataTran.Commit()

            DBData.Close()
            DBDataRead.Close()

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()

            Return False

        Finally
            ' Both connections are closed on every path, each only if it is still open.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()

        End Try

    End Function

#End Region


#End Region

End Class
