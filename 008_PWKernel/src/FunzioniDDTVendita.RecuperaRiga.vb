' Reads sales DDT rows from dt_ddtven_rows and maps them into RigaDDT structures, and creates DDT
' rows from order rows inside a transaction. Each RecuperaRigaDDTVendita overload ends in the one
' that takes a connection and an optional transaction. That overload filters by company
' (Login.Azienda) and key, optionally fetches the row's notes through RecuperaNoteRigaDDT, and
' hands each row to RiempiStrutturaRigaDDTVendita. InserisciRigaDDTVenditaDaOrdine opens two
' connections, starts a transaction on one, and delegates to a worker overload. On error, methods
' pass the exception to Utility.LogRecord and return Nothing or -1.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniDDTVendita

    ''' <summary>
    ''' Copies columns of the enumerator's current row into a new RigaDDT by column name, so the
    ''' caller must already have called MoveNext. A missing column or a failed conversion goes to
    ''' the Catch, and the whole row comes back as Nothing.
    ''' </summary>
    Public Function RiempiStrutturaRigaDDTVendita(ByVal RigheDati As IEnumerator, ByVal ArrayNote As System.Collections.ArrayList) As RigaDDT

        Try

            Dim RigaDDTLetta As New RigaDDT

            RigaDDTLetta.Chiave = RigheDati.Current("CHIAVE")
            RigaDDTLetta.ChiaveDDT = RigheDati.Current("CHIAVEDDT")

            RigaDDTLetta.NumeroDDT = RigheDati.Current("NUMERODDT")
            RigaDDTLetta.DataDDT = RigheDati.Current("DATADDT")
            RigaDDTLetta.TipoProdotto = RigheDati.Current("TIPOPRODOTTO")
            RigaDDTLetta.ClienteFatturazione = RigheDati.Current("CLIENTEFATTURAZIONE")
            RigaDDTLetta.CodiceIntestatario = RigheDati.Current("ELEMENTO")

            RigaDDTLetta.Valuta = RigheDati.Current("VALUTA")
            RigaDDTLetta.CausaleVendita = RigheDati.Current("CAUSALE")

            RigaDDTLetta.TipoRiga = RigheDati.Current("TIPORIGA")
            RigaDDTLetta.Magazzino = RigheDati.Current("MAGAZZINO")
            RigaDDTLetta.Prodotto = RigheDati.Current("CODICEARTICOLO")
            RigaDDTLetta.DescrizioneProdotto = RigheDati.Current("DESCRIZIONEARTICOLO")
            RigaDDTLetta.UnitaMisura = RigheDati.Current("UM")

            RigaDDTLetta.Quantita = RigheDati.Current("QUANTITA")
            RigaDDTLetta.Prezzo = RigheDati.Current("PREZZO")
            RigaDDTLetta.Sconto1 = RigheDati.Current("SCONTO1")
            RigaDDTLetta.Sconto2 = RigheDati.Current("SCONTO2")
            RigaDDTLetta.Sconto3 = RigheDati.Current("SCONTO3")
            RigaDDTLetta.Sconto4 = RigheDati.Current("SCONTO4")
            RigaDDTLetta.Sconto5 = RigheDati.Current("SCONTO5")
            RigaDDTLetta.Sconto6 = RigheDati.Current("SCONTO6")
            RigaDDTLetta.Sconto7 = RigheDati.Current("SCONTO7")
            RigaDDTLetta.Sconto8 = RigheDati.Current("SCONTO8")
            RigaDDTLetta.Sconto9 = RigheDati.Current("SCONTO9")
            RigaDDTLetta.ScontoNC = RigheDati.Current("SCONTONC")

            RigaDDTLetta.Riferimenti = RigheDati.Current("RIFERIMENTICLIENTE")
            RigaDDTLetta.DataRiferimenti = RigheDati.Current("DATARIFERIMENTICLIENTE")

            RigaDDTLetta.ChiaveOrdine = RigheDati.Current("CHIAVEORDINE")
            RigaDDTLetta.ChiaveRigaOrdine = RigheDati.Current("CHIAVERIGAORDINE")

            RigaDDTLetta.DataConsegnaRichiesta = RigheDati.Current("DATACONSEGNARICHIESTA")
            RigaDDTLetta.DataCreazione = RigheDati.Current("DATACREAZIONERIGA")

            RigaDDTLetta.CodiceIva = RigheDati.Current("CODICEIVA")
            ' Unlike the other fields, Peso goes through Decimal.Parse. A null or non-numeric
            ' value there throws, and the row is lost to the Catch.
            RigaDDTLetta.Peso = Decimal.Parse(RigheDati.Current("PESO"))
            RigaDDTLetta.Colli = RigheDati.Current("COLLI")

            RigaDDTLetta.DataFatturazione = RigheDati.Current("DATAFATTURAZIONE")
            RigaDDTLetta.ValoreFatturazione = RigheDati.Current("VALOREFATTURAZIONE")
            RigaDDTLetta.QuantitaFatturazione = RigheDati.Current("QUANTITAFATTURAZIONE")

            ' Concatenating with "" turns a DBNull into an empty string before trimming and
            ' upper-casing. For example, " p " becomes "P" and maps to Parziale, while blank or
            ' unknown codes fall back to NonIniziata.
            Select Case (RigheDati.Current("AVANZAMENTOFATTURAZIONE") & "").ToString().Trim().ToUpper()
                Case "N"
                    RigaDDTLetta.AvanzamentoFatturazione = Avanzamento.NonIniziata
                Case "P"
                    RigaDDTLetta.AvanzamentoFatturazione = Avanzamento.Parziale
                Case "C"
                    RigaDDTLetta.AvanzamentoFatturazione = Avanzamento.Completata
                Case Else
                    RigaDDTLetta.AvanzamentoFatturazione = Avanzamento.NonIniziata
            End Select

            RigaDDTLetta.Capozona = RigheDati.Current("CAPOZONA")
            RigaDDTLetta.ProvvigioneCapozona = RigheDati.Current("PROVVIGIONECAPOZONA")

            RigaDDTLetta.Agente = RigheDati.Current("AGENTE")
            RigaDDTLetta.ProvvigioneAgente = RigheDati.Current("PROVVIGIONEAGENTE")

            RigaDDTLetta.Negozio = RigheDati.Current("NEGOZIO")
            RigaDDTLetta.ProvvigioneNegozio = RigheDati.Current("PROVVIGIONENEGOZIO")

            RigaDDTLetta.Promozione = RigheDati.Current("PROMOZIONE")
            RigaDDTLetta.DistintaBase = RigheDati.Current("DISTINTABASE")

            RigaDDTLetta.Ordinamento = RigheDati.Current("ORDINAMENTO")
            RigaDDTLetta.Coupon = RigheDati.Current("COUPON")
            RigaDDTLetta.Omaggio = RigheDati.Current("OMAGGIO")

            RigaDDTLetta.Consorzio = RigheDati.Current("CONSORZIO")
            RigaDDTLetta.Associazione = RigheDati.Current("ASSOCIAZIONE")
            RigaDDTLetta.AreaManager = RigheDati.Current("AREAMANAGER")

            RigaDDTLetta.VaTot = RigheDati.Current("VATOT")
            RigaDDTLetta.Cambio = RigheDati.Current("CAMBIO")
            RigaDDTLetta.VaTotVa = RigheDati.Current("VATOTVA")

            RigaDDTLetta.Kkit = RigheDati.Current("KKIT")
            RigaDDTLetta.MegaCons = RigheDati.Current("MEGACONS")
            RigaDDTLetta.Commessa = RigheDati.Current("COMMESSA")

            RigaDDTLetta.UMVendita = RigheDati.Current("UMVEN")
            RigaDDTLetta.QuantitaVendita = RigheDati.Current("QTAVEN")
            RigaDDTLetta.PrezzoVendita = RigheDati.Current("PRZVEN")

            RigaDDTLetta.MegaAssociazione = RigheDati.Current("MEGAASSOCIAZIONE")

            ' The row gets a shallow copy of the notes list, so later changes to the caller's
            ' ArrayList do not affect it. With Nothing, ListaNote keeps its default.
            If Not ArrayNote Is Nothing Then
                RigaDDTLetta.ListaNote = ArrayNote.Clone
            End If

            Return RigaDDTLetta

        Catch ex As Exception
            ' Callers must check for Nothing, because a failure on any single field discards the
            ' whole row.
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try

    End Function

    ' Recupera le note legate alla riga DDT e le inserisce nella struttura
    Public Function RecuperaRigaDDTVendita(ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaDDT

        ' This overload owns its connection. The Finally block closes it even when the read
        ' throws.
        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString

            DBData.Open()

            ' Passing Nothing as the transaction makes the command run on the connection without
            ' enlisting in any transaction.
            RecuperaRigaDDTVendita = RecuperaRigaDDTVendita(DBData, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)

            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        Finally

            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' This is a convenience overload for callers with an open connection and no transaction. By
    ''' default, no notes are read and the note mode is Html.
    ''' </summary>
    Public Function RecuperaRigaDDTVendita(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer, Optional ByVal RecuperaNote As Boolean = False, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As RigaDDT

        Try

            Return RecuperaRigaDDTVendita(DBdata, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' This is the core reader that the other RecuperaRigaDDTVendita overloads call. The connection
    ''' must already be open.
    ''' </summary>
    Public Function RecuperaRigaDDTVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, Optional ByVal RecuperaNote As Boolean = False, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As RigaDDT

        Try

            Dim RigaDDTLetta As New RigaDDT

            ' DITTA is bound as a parameter. The integer Chiave is written directly into the SQL
            ' text.
            Dim StrSQL As String = ("SELECT * " & _
                                    "FROM dt_ddtven_rows " & _
                                    "WHERE DITTA=? AND " & _
                                    "CHIAVE=" & Chiave)

            Dim DBCommand As OdbcCommand = Nothing

            ' When the connection has a pending transaction, ADO.NET requires the command to carry
            ' that transaction. For this reason the command is built with DBdataTran whenever one
            ' is supplied.
            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(StrSQL, DBdata)
            Else
                DBCommand = New OdbcCommand(StrSQL, DBdata, DBdataTran)
            End If

            ' ODBC binds "?" placeholders by position, so the order in which parameters are added
            ' matters and their names do not.
            DBCommand.Parameters.AddWithValue("DITTA", Login.Azienda)

            Dim DBAdapter As OdbcDataAdapter

            DBAdapter = New OdbcDataAdapter(DBCommand)

            ' Eseguo la query
            Dim Tabella As New DataTable
            DBAdapter.Fill(Tabella)

            Dim RigheDati As IEnumerator = Tabella.Rows.GetEnumerator

            ' Each matching row overwrites RigaDDTLetta, so the result is the last row read. If no
            ' row matches, the empty RigaDDT created above is returned, not Nothing.
            While RigheDati.MoveNext

                Dim ArrayNote As System.Collections.ArrayList = Nothing

                If RecuperaNote = True Then
                    ' Notes are read on the same connection and transaction, so they can see
                    ' uncommitted changes made within that transaction.
                    ArrayNote = RecuperaNoteRigaDDT(DBdata, DBdataTran, RigheDati.Current("CHIAVE"), ModalitaRecuperaNote)
                End If

                RigaDDTLetta = RiempiStrutturaRigaDDTVendita(RigheDati, ArrayNote)

            End While

            Return RigaDDTLetta

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try

    End Function

    ' Effettua l'importazione manuale per le righe DDT presa dalla riga Ordine selezionato
    Public Function InserisciRigaDDTVenditaDaOrdine(ByVal ChiaveDDT As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal Quantita As Decimal, ByVal ComportamentoKitElos As Boolean, ByVal MemorizzaDistintaElos As Boolean, ByVal RicalcolaAutoPesiColli As Boolean, ByVal PrelieviAutomaticiLotti As Boolean) As Integer

        ' DBData carries the transaction. DBData2 is a second connection opened without a
        ' transaction and passed as the first argument to the worker overload.
        Dim DBData As New OdbcConnection
        Dim DBTrans As OdbcTransaction = Nothing
        Dim DBData2 As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTrans = DBData.BeginTransaction

            DBData2.ConnectionString = Login.DBAziendaString
            DBData2.Open()

            Dim ChiaveEvasa As Integer = InserisciRigaDDTVenditaDaOrdine(DBData2, DBData, DBTrans, ChiaveDDT, ChiaveRigaOrdine, Quantita, ComportamentoKitElos, MemorizzaDistintaElos, RicalcolaAutoPesiColli, PrelieviAutomaticiLotti)

            ' A key of zero or less is treated as failure. Throwing here routes control to the
            ' Catch, which rolls back everything the worker did on DBData.
            If ChiaveEvasa <= 0 Then
                Throw New Exception("er_InserisciRigaDDTVenditaDaOrdine")
            End If

            ' The commit happens only after the worker returns a positive key. That key is then
            ' returned to the caller.
            DBTrans.Commit()

            DBData.Close()
            DBData2.Close()

            Return ChiaveEvasa

        Catch ex As Exception

            ' DBTrans stays Nothing if opening DBData or starting the transaction failed, so there
            ' is nothing to roll back in that case.
            If Not (DBTrans Is Nothing) Then
                DBTrans.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)

            ' -1 is this method's failure value. It matches the non-positive check applied to the
            ' worker's result.
            Return -1

        Finally

            ' Both connections are closed here on every path, including after a commit or a
            ' rollback.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If

            If DBData2.State <> ConnectionState.Closed Then
                DBData2.Close()
            End If

        End Try

    End Function

End Class
