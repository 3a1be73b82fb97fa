' Reads sales invoice rows from the dt_fatven_rows table over ODBC and turns each database row
' into a RigaFattura, optionally with its notes attached. Rows are looked up either by the row key
' CHIAVE or by the delivery-note row key CHIAVERIGADDT, and each lookup has three overloads. The
' one without a connection opens its own from Login.DBAziendaString, the one taking a connection
' passes no transaction, and both end in the overload that takes a connection plus an optional
' transaction. That overload runs the query, fetches notes per row through RecuperaNoteRigaFattura
' when asked, and hands each row to RiempiStrutturaRigaFatturaVendita for the column-by-column
' copy. Every method logs any exception through Utility.LogRecord with the current user and
' returns Nothing instead of throwing.
Imports System.Data.Odbc

Partial Public Class FunzioniFattureVendita

    ''' <summary>
    ''' Copies the row the enumerator currently points at into a RigaFattura, so the caller must
    ''' already have called MoveNext successfully. Every column goes through CInt, CStr, CDec or
    ''' CBool, so a DBNull or non-convertible value in any column read here throws and makes the
    ''' whole result Nothing, never a partly filled row.
    ''' </summary>
    Private Function RiempiStrutturaRigaFatturaVendita(ByVal RigheDati As IEnumerator, _
            ByVal ArrayNote As ArrayList) As RigaFattura
        Try
            Dim RigaFatturaVendita As RigaFattura = Nothing

            With RigaFatturaVendita
                .Chiave = CInt(RigheDati.Current.Item("CHIAVE"))
                .ChiaveFattura = CStr(RigheDati.Current.Item("CHIAVEFATTURA"))
                .NumeroFattura = CStr(RigheDati.Current.Item("NUMEROFATTURA"))
                .DataFattura = CInt(RigheDati.Current.Item("DATAFATTURA"))
                .TipoProdotto = CStr(RigheDati.Current.Item("TIPOPRODOTTO"))
                .CodiceIntestatario = CStr(RigheDati.Current.Item("ELEMENTO"))
                .ClienteFatturazione = CStr(RigheDati.Current.Item("CLIENTEFATTURAZIONE"))
                .ClienteSpedizione = CStr(RigheDati.Current.Item("CLIENTESPEDIZIONE"))
                .Valuta = CStr(RigheDati.Current.Item("VALUTA"))
                .CausaleVendita = CStr(RigheDati.Current.Item("CAUSALE"))
                ' TIPORIGA is mapped from its code to the enum, e.g. "3" gives
                ' RigaFatturaDifferita; a code outside 1 to 5 matches no case and leaves TipoRiga
                ' unassigned.
                Select Case RigheDati.Current.Item("TIPORIGA")
                    Case "1"
                        .TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaVendita
                    Case "2"
                        .TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaFatturaImmediata
                    Case "3"
                        .TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaFatturaDifferita
                    Case "4"
                        .TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaOrdineCliente
                    Case "5"
                        .TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaOrdineFornitore
                End Select
                .Magazzino = CStr(RigheDati.Current.Item("MAGAZZINO"))
                .Prodotto = CStr(RigheDati.Current.Item("CODICEARTICOLO"))
                .DescrizioneProdotto = CStr(RigheDati.Current.Item("DESCRIZIONEARTICOLO"))
                .UnitaMisura = CStr(RigheDati.Current.Item("UM"))
                .Quantita = CDec(RigheDati.Current.Item("QUANTITA"))
                .Prezzo = CDec(RigheDati.Current.Item("PREZZO"))
                .Sconto1 = CDec(RigheDati.Current.Item("SCONTO1"))
                .Sconto2 = CDec(RigheDati.Current.Item("SCONTO2"))
                .Sconto3 = CDec(RigheDati.Current.Item("SCONTO3"))
                .Sconto4 = CDec(RigheDati.Current.Item("SCONTO4"))
                .Sconto5 = CDec(RigheDati.Current.Item("SCONTO5"))
                .Sconto6 = CDec(RigheDati.Current.Item("SCONTO6"))
                .Sconto7 = CDec(RigheDati.Current.Item("SCONTO7"))
                .Sconto8 = CDec(RigheDati.Current.Item("SCONTO8"))
                .Sconto9 = CDec(RigheDati.Current.Item("SCONTO9"))
                .ScontoNC = CDec(RigheDati.Current.Item("SCONTONC"))
                .Riferimenti = CStr(RigheDati.Current.Item("RIFERIMENTICLIENTE"))
                .DataRiferimenti = CInt(RigheDati.Current.Item("DATARIFERIMENTICLIENTE"))
                .ChiaveOrdine = CInt(RigheDati.Current.Item("CHIAVEORDINE"))
                .ChiaveRigaOrdine = CInt(RigheDati.Current.Item("CHIAVERIGAORDINE"))
                .ChiaveDDT = CInt(RigheDati.Current.Item("CHIAVEDDT"))
                .ChiaveRigaDDT = CInt(RigheDati.Current.Item("CHIAVERIGADDT"))
                .DataConsegnaRichiesta = CInt(RigheDati.Current.Item("DATACONSEGNARICHIESTA"))
                .DataCreazione = CInt(RigheDati.Current.Item("DATACREAZIONERIGA"))
                .CodiceIva = CStr(RigheDati.Current.Item("CODICEIVA"))
                ' Unlike the neighbouring CDec calls, PESO is turned into text and parsed with
                ' Decimal.Parse, which follows the current culture's number format, so text not in
                ' that format throws and fails the whole row.
                .Peso = Decimal.Parse(CStr(RigheDati.Current.Item("PESO")))
                .Colli = CDec(RigheDati.Current.Item("COLLI"))
                .Capozona = CStr(RigheDati.Current.Item("CAPOZONA"))
                .ProvvigioneCapozona = CDec(RigheDati.Current.Item("PROVVIGIONECAPOZONA"))
                .Agente = CStr(RigheDati.Current.Item("AGENTE"))
                .ProvvigioneAgente = CDec(RigheDati.Current.Item("PROVVIGIONEAGENTE"))
                .Negozio = CStr(RigheDati.Current.Item("NEGOZIO"))
                .ProvvigioneNegozio = CDec(RigheDati.Current.Item("PROVVIGIONENEGOZIO"))
                .Promozione = CInt(RigheDati.Current.Item("PROMOZIONE"))
                .DistintaBase = CStr(RigheDati.Current.Item("DISTINTABASE"))
                .Coupon = CInt(RigheDati.Current.Item("COUPON"))
                .Ordinamento = CInt(RigheDati.Current.Item("ORDINAMENTO"))
                .ContoProdotto = CStr(RigheDati.Current.Item("CONTOPRODOTTO"))
                .Omaggio = CBool(RigheDati.Current.Item("OMAGGIO"))
                ' Notes are attached only when the caller supplied a list; ArrayList.Clone makes a
                ' shallow copy, so the row gets its own list while the note objects themselves are
                ' shared with ArrayNote.
                If ArrayNote Is Nothing = False Then
                    .ListaNote = ArrayNote.Clone
                End If
                .Cambio = CDec(RigheDati.Current.Item("CAMBIO"))
                .PrezzoValAzienda = CDec(RigheDati.Current.Item("PREZZOVALAZIENDA"))
                .TariffaDoganale = CStr(RigheDati.Current.Item("TARIFFADOGANALE"))
                .Consorzio = CStr(RigheDati.Current.Item("CONSORZIO"))
                .Associazione = CStr(RigheDati.Current.Item("ASSOCIAZIONE"))
                .AreaManager = CStr(RigheDati.Current.Item("AREAMANAGER"))
                .VaTot = CDec(RigheDati.Current.Item("VATOT"))
                .VaTotVa = CDec(RigheDati.Current.Item("VATOTVA"))
                .VaScontoPag = CDec(RigheDati.Current.Item("VASCONTOPAG"))
                .VaScontoPagVa = CDec(RigheDati.Current.Item("VASCONTOPAGVA"))
                .CentroDiCosto = CStr(RigheDati.Current.Item("CENTRODICOSTO"))
                .VoceDiCosto = CStr(RigheDati.Current.Item("VOCEDICOSTO"))
                .kkit = CInt(RigheDati.Current.Item("KKIT"))
                .MegaCons = CStr(RigheDati.Current.Item("MEGACONS"))
                .Commessa = CStr(RigheDati.Current.Item("COMMESSA"))
                .CodRitenuta = CStr(RigheDati.Current.Item("CODRITENUTA"))
                .UMVendita = CStr(RigheDati.Current.Item("UMVEN"))
                .QuantitaVendita = CDec(RigheDati.Current.Item("QTAVEN"))
                .PrezzoVendita = CDec(RigheDati.Current.Item("PRZVEN"))
                .EsenteConai = CBool(RigheDati.Current.Item("ESENTECONAI"))
                .PrezzoVenVa = CDec(RigheDati.Current.Item("PREZZOVENVA"))
                .MadeIn = CStr(RigheDati.Current.Item("MADEIN"))
                .OriPrefEu = CInt(RigheDati.Current.Item("ORIPREFEU"))
                .ProporzionaValoreSuFatt = CDec(RigheDati.Current.Item("PROPORZIONAVALORESUFATT"))
                .MegaAssociazione = CStr(RigheDati.Current.Item("MEGAASSOCIAZIONE"))
            End With

            Return RigaFatturaVendita

        Catch ex As Exception
            ' Any conversion failure above lands here, and Nothing tells the calling lookup that
            ' this row could not be built.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection to the company database, delegates to the transaction overload
    ''' with no transaction, and closes the connection. The Finally block also closes it when Open
    ''' or the lookup throws, so no connection stays open on failure.
    ''' </summary>
    Public Function RecuperaRigaFatturaVendita(ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, _
            ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaFattura
        Dim DBDati As New OdbcConnection

        Try
            DBDati.ConnectionString = Me.Login.DBAziendaString
            DBDati.Open()
            Dim RigaFattura As RigaFattura = Me.RecuperaRigaFatturaVendita(DBDati, Nothing, Chiave, _
                    RecuperaNote, ModalitaRecuperaNote)
            DBDati.Close()
            Return RigaFattura

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Runs on a connection the caller already opened and keeps owning, outside any transaction; by
    ''' default notes are fetched and returned as Html.
    ''' </summary>
    Public Function RecuperaRigaFatturaVendita(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer, _
            Optional ByVal RecuperaNote As Boolean = True, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As RigaFattura
        Try
            Return Me.RecuperaRigaFatturaVendita(DBdata, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Core lookup by CHIAVE. The command joins DBdataTran when one is given, so the read takes
    ''' part in that transaction; ADO.NET rejects a command without its transaction while the
    ''' connection has a pending local transaction.
    ''' </summary>
    Public Function RecuperaRigaFatturaVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
            ByVal Chiave As Integer, Optional ByVal RecuperaNote As Boolean = True, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As RigaFattura
        Try
            ' Starts as a new empty RigaFattura, which is what comes back when no row matches the
            ' key.
            Dim RigaFatturaVendita As New RigaFattura
            Dim Where As String = "SELECT * FROM dt_fatven_rows WHERE CHIAVE=" & CStr(Chiave)
            Dim xCMD As Odbc.OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                xCMD = New Odbc.OdbcCommand(Where, DBdata)
            Else
                xCMD = New Odbc.OdbcCommand(Where, DBdata, DBdataTran)
            End If
            Dim xDA As New Odbc.OdbcDataAdapter(xCMD)
            Dim xDT As New DataTable

            xDA.Fill(xDT)

            ' Popolo la stuttura con i dati
            Dim righeDati As IEnumerator = xDT.Rows.GetEnumerator
            ' Stays Nothing when RecuperaNote is False, so the fill step leaves ListaNote unset.
            Dim ArrayNote As ArrayList = Nothing

            ' Each matching row is filled in turn and overwrites the previous result, so with
            ' several matches only the last row read is returned. Notes are queried once per row,
            ' using that row's CHIAVE and the same transaction.
            Do While righeDati.MoveNext
                If RecuperaNote = True Then
                    ArrayNote = Me.RecuperaNoteRigaFattura(DBdata, DBdataTran, CInt(righeDati.Current.Item("CHIAVE")), _
                            ModalitaRecuperaNote)
                End If
                RigaFatturaVendita = Me.RiempiStrutturaRigaFatturaVendita(righeDati, ArrayNote)
            Loop

            Return RigaFatturaVendita

        Catch ex As Exception
            ' Failures in the query, the note lookup or the fill are logged here, and the caller
            ' gets Nothing.
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens and closes its own connection exactly as the CHIAVE variant does, but looks the row up
    ''' by its delivery-note row key.
    ''' </summary>
    Public Function RecuperaRigaFatturaVenditaDaKRigaDDT(ByVal KRigaDDT As Integer, ByVal RecuperaNote As Boolean, _
            ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaFattura
        Dim DBDati As New OdbcConnection

        Try
            DBDati.ConnectionString = Me.Login.DBAziendaString
            DBDati.Open()
            Dim RigaFattura As RigaFattura = Me.RecuperaRigaFatturaVenditaDaKRigaDDT(DBDati, Nothing, KRigaDDT, _
                    RecuperaNote, ModalitaRecuperaNote)
            DBDati.Close()
            Return RigaFattura

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection with no transaction; unlike the CHIAVE variant,
    ''' RecuperaNote and the note mode have no defaults and must be passed.
    ''' </summary>
    Public Function RecuperaRigaFatturaVenditaDaKRigaDDT(ByRef DBdata As OdbcConnection, _
            ByVal KRigaDDT As Integer, ByVal RecuperaNote As Boolean, _
            ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaFattura
        Try
            Return Me.RecuperaRigaFatturaVenditaDaKRigaDDT(DBdata, Nothing, KRigaDDT, RecuperaNote, ModalitaRecuperaNote)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same flow as the CHIAVE lookup but filters on CHIAVERIGADDT rather than the row key. If
    ''' several rows match, e.g. three, three note queries run and only the third row read is
    ''' returned.
    ''' </summary>
    Public Function RecuperaRigaFatturaVenditaDaKRigaDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
            ByVal KRigaDDT As Integer, ByVal RecuperaNote As Boolean, _
            ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaFattura
        Try
            ' An empty RigaFattura is returned when no row carries this delivery-note row key.
            Dim RigaFatturaVendita As New RigaFattura
            Dim Where As String = "SELECT * FROM dt_fatven_rows WHERE CHIAVERIGADDT=" & KRigaDDT
            Dim xCMD As Odbc.OdbcCommand = Nothing

            ' The transaction is attached only when given, for the same reason as in the CHIAVE
            ' lookup.
            If DBdataTran Is Nothing Then
                xCMD = New Odbc.OdbcCommand(Where, DBdata)
            Else
                xCMD = New Odbc.OdbcCommand(Where, DBdata, DBdataTran)
            End If

            Dim xDA As New Odbc.OdbcDataAdapter(xCMD)
            Dim xDT As New DataTable

            xDA.Fill(xDT)

            ' Popolo la stuttura con i dati
            Dim righeDati As IEnumerator = xDT.Rows.GetEnumerator
            Dim ArrayNote As ArrayList = Nothing

            Do While righeDati.MoveNext
                If RecuperaNote = True Then
                    ArrayNote = Me.RecuperaNoteRigaFattura(DBdata, DBdataTran, CInt(righeDati.Current.Item("CHIAVE")), _
                            ModalitaRecuperaNote)
                End If
                RigaFatturaVendita = Me.RiempiStrutturaRigaFatturaVendita(righeDati, ArrayNote)
            Loop

            Return RigaFatturaVendita

        Catch ex As Exception
            ' Any failure in the query, the note lookup or the fill is logged with the current
            ' user, and Nothing is returned, so callers must check for it before using the row.
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
