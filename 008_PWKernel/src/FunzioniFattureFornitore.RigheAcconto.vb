' Reads and inserts rows of the dt_fatfor_racst table, each tying a supplier invoice
' (ChiaveFattura) to a RigaFatturaAcconto row (ChiaveRigaAcconto) and its order. Each lookup comes
' in three overloads: one opens and closes its own connection, one reuses the caller's open
' connection, and the last also accepts a transaction and does the real work, building the query
' and mapping each row through RiempiStrutturaRigaFatturaAccontoStornata. Insertion loads the
' source acconto row and the target invoice header, derives the absolute and currency amounts,
' resolves accounts, writes the row and its notes, then updates progress on the acconto row, the
' headers and the order. Every step of an insertion shares one connection and transaction, and
' failures are logged and returned as Nothing or -1 rather than thrown.
Imports System.Data.Odbc

Partial Public Class FunzioniFattureFornitore

#Region "FATTURE ACCONTO STORNATE"

#Region "Struttura dati"

    'FATTURE ACCONTO STORNATE

    Private Function RiempiStrutturaRigaFatturaAccontoStornata(ByVal RigheDati As IEnumerator, ByVal ArrayNote As ArrayList) As RigaFatturaAccontoStornata

        ' Copies the columns of the row the enumerator currently points at into a new structure,
        ' so the caller must have called MoveNext with a True result first. Any failure reading or
        ' converting a column is logged and Nothing is returned, which the list loaders add to
        ' their result as it is.
        Try

            Dim RigaFatturaAcconto As New RigaFatturaAccontoStornata

            RigaFatturaAcconto.Chiave = RigheDati.Current("CHIAVE")
            RigaFatturaAcconto.ChiaveRigaAcconto = RigheDati.Current("CHIAVERIGAACCONTO")
            RigaFatturaAcconto.ChiaveFatturaAcconto = RigheDati.Current("CHIAVEFATTURAACCONTO")
            RigaFatturaAcconto.ChiaveOrdine = RigheDati.Current("CHIAVEORDINE")
            ' Concatenating with "" turns a DBNull into an empty string before Trim and ToUpper,
            ' so " a " maps to Acquisto, and null or any unknown code maps to NONSETTATO.
            Select Case (RigheDati.Current("TIPOORDINE") & "").Trim.ToUpper
                Case "A"
                    RigaFatturaAcconto.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Acquisto
                Case "C"
                    RigaFatturaAcconto.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ContoLavoro
                Case "P"
                    RigaFatturaAcconto.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Produzione
                Case Else
                    RigaFatturaAcconto.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.NONSETTATO
            End Select
            RigaFatturaAcconto.ChiaveFattura = RigheDati.Current("CHIAVEFATTURA")
            RigaFatturaAcconto.Valore = RigheDati.Current("VALORE")
            ' There is no Case Else, so a null or unknown TIPORIGA leaves TipoRiga at the value
            ' the new structure starts with.
            Select Case (RigheDati.Current("TIPORIGA") & "").Trim.ToUpper
                Case "A"
                    RigaFatturaAcconto.TipoRiga = TipoRigaFatturaAcconto.ValoreAssoluto
                Case "P"
                    RigaFatturaAcconto.TipoRiga = TipoRigaFatturaAcconto.PercentualeSulTotale
            End Select
            RigaFatturaAcconto.ValoreAssoluto = RigheDati.Current("VALOREASSOLUTO")
            RigaFatturaAcconto.RiferimentiCommesse = RigheDati.Current("RIFERIMENTICOMMESSE")
            RigaFatturaAcconto.ContoStandard = RigheDati.Current("CONTOSTANDARD")
            RigaFatturaAcconto.CentroDiCosto = RigheDati.Current("CENTRODICOSTO")
            RigaFatturaAcconto.VoceDiCosto = RigheDati.Current("VOCEDICOSTO")
            RigaFatturaAcconto.Valuta = RigheDati.Current("VALUTA")
            RigaFatturaAcconto.Cambio = RigheDati.Current("CAMBIO")
            RigaFatturaAcconto.ValoreAssolutoVA = RigheDati.Current("VALOREASSOLUTOVA")

            ' ArrayList.Clone is a shallow copy: later changes to the caller's list do not reach
            ' the row, but the note objects themselves are shared.
            If Not ArrayNote Is Nothing Then
                RigaFatturaAcconto.ListaNote = ArrayNote.Clone
            End If

            Return RigaFatturaAcconto

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

#End Region

#Region "Recupera"

    ''' <summary>
    ''' Opens a private connection from Login.DBAziendaString, delegates to the transaction-aware
    ''' overload with no transaction and closes it again. The Finally block closes the connection
    ''' when the query fails too, and errors give Nothing.
    ''' </summary>
    Public Function RecuperaRigaFatturaAccontoStornata(ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaFatturaAccontoStornata

        Dim DBdata As New OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Ris As RigaFatturaAccontoStornata = RecuperaRigaFatturaAccontoStornata(DBdata, Chiave, RecuperaNote, ModalitaRecuperaNote)
            DBdata.Close()

            Return Ris

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Uses a connection the caller has already opened and leaves it open; no transaction is
    ''' involved.
    ''' </summary>
    Public Function RecuperaRigaFatturaAccontoStornata(ByRef DBdata As OdbcConnection,
                                                       ByVal Chiave As Integer,
                                                       ByVal RecuperaNote As Boolean,
                                                       ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaFatturaAccontoStornata

        Try

            Return RecuperaRigaFatturaAccontoStornata(DBdata, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Loads the dt_fatfor_racst row with the given key, optionally with its notes, inside the
    ''' caller's transaction when one is passed.
    ''' </summary>
    Public Function RecuperaRigaFatturaAccontoStornata(ByRef DBdata As OdbcConnection,
                                                       ByRef DBdataTran As OdbcTransaction,
                                                       ByVal Chiave As Integer,
                                                       Optional ByVal RecuperaNote As Boolean = False,
                                                       Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As RigaFatturaAccontoStornata

        Try

            Dim RigaFatturaAcconto As New RigaFatturaAccontoStornata

            ' Chiave is an Integer, so concatenating it yields only digits; the company goes
            ' through a parameter. Rows with a null or empty DITTA match every company, and unlike
            ' the list queries below there is no STATO filter.
            Dim queryString As String = "SELECT * FROM dt_fatfor_racst WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?) AND CHIAVE=" & Chiave

            Dim DBcommand As OdbcCommand = Nothing
            ' When the connection has a pending transaction, ADO.NET requires each command on it
            ' to carry that transaction, otherwise execution fails.
            If DBdataTran Is Nothing Then

                DBcommand = New System.Data.Odbc.OdbcCommand(queryString, DBdata)

            Else

                DBcommand = New System.Data.Odbc.OdbcCommand(queryString, DBdata, DBdataTran)

            End If
            ' ODBC binds "?" placeholders by position, so the parameter name is only a label.
            ' Appending "" turns a Nothing Login.Azienda into an empty string.
            DBcommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim DBAdapter As New OdbcDataAdapter(DBcommand)
            Dim DBtable As New DataTable

            DBAdapter.Fill(DBtable)

            ' If no row matches, the empty structure created above is returned rather than
            ' Nothing; if several match, each overwrites the previous and the last one is
            ' returned.
            Dim RigheDati As IEnumerator = DBtable.Rows.GetEnumerator

            Do While RigheDati.MoveNext

                Dim ArrayNote As ArrayList = Nothing
                If RecuperaNote Then
                    ' Notes are read on the same connection and transaction, so rows written
                    ' earlier in an open transaction are visible.
                    ArrayNote = PrelevaNoteRigaFatturaAccontoStornata(DBdata, DBdataTran, RigheDati.Current("CHIAVE"))
                End If

                ' A mapping failure yields Nothing here, and that becomes the method's result.
                RigaFatturaAcconto = RiempiStrutturaRigaFatturaAccontoStornata(RigheDati, ArrayNote)

            Loop

            Return RigaFatturaAcconto

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function


    ''' <summary>
    ''' Lists the rows of one invoice using a connection opened and closed here; Nothing on error,
    ''' an empty list when the invoice has none.
    ''' </summary>
    Public Function RecuperaRigheFatturaAccontoStornate(ByVal ChiaveFattura As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList

        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Ris As ArrayList = RecuperaRigheFatturaAccontoStornate(DBdata, Nothing, ChiaveFattura, RecuperaNote, ModalitaRecuperaNote)
            DBdata.Close()

            Return Ris

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Reuses the caller's open connection and leaves it open, passing no transaction.
    ''' </summary>
    Public Function RecuperaRigheFatturaAccontoStornate(ByRef DBdata As OdbcConnection,
                                                        ByVal ChiaveFattura As Integer,
                                                        ByVal RecuperaNote As Boolean,
                                                        ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList

        Try

            Return RecuperaRigheFatturaAccontoStornate(DBdata, Nothing, ChiaveFattura, RecuperaNote, ModalitaRecuperaNote)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Lists the rows whose CHIAVEFATTURA is the given invoice, optionally with notes, inside the
    ''' caller's transaction when one is passed.
    ''' </summary>
    Public Function RecuperaRigheFatturaAccontoStornate(ByRef DBdata As OdbcConnection,
                                                        ByRef DBdataTran As OdbcTransaction,
                                                        ByVal ChiaveFattura As Integer,
                                                        ByVal RecuperaNote As Boolean,
                                                        ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList

        Try

            Dim RisArray As New ArrayList

            ' Only rows with a null or empty STATO are listed; a row with any STATO value is
            ' skipped.
            Dim queryString As String = "SELECT * FROM dt_fatfor_racst WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND CHIAVEFATTURA=" & ChiaveFattura

            Dim DBcommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then

                DBcommand = New System.Data.Odbc.OdbcCommand(queryString, DBdata)

            Else

                DBcommand = New System.Data.Odbc.OdbcCommand(queryString, DBdata, DBdataTran)

            End If
            DBcommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim DBAdapter As New OdbcDataAdapter(DBcommand)
            Dim DBtable As New DataTable

            DBAdapter.Fill(DBtable)

            Dim RigheDati As IEnumerator = DBtable.Rows.GetEnumerator

            Do While RigheDati.MoveNext

                Dim ArrayNote As ArrayList = Nothing
                If RecuperaNote Then
                    ArrayNote = PrelevaNoteRigaFatturaAccontoStornata(DBdata, DBdataTran, RigheDati.Current("CHIAVE"))
                End If

                ' Rows are added in the order the table returns them; the query has no ORDER BY,
                ' so that order is not fixed.
                RisArray.Add(RiempiStrutturaRigaFatturaAccontoStornata(RigheDati, ArrayNote))

            Loop

            ' An empty list means no matching rows, while Nothing from the Catch means the query
            ' itself failed, so callers can tell the two apart.
            Return RisArray

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function


    ''' <summary>
    ''' Lists the rows linked to one order using a private connection that the Finally block always
    ''' closes.
    ''' </summary>
    Public Function RecuperaRigheFatturaAccontoStornateDaChiaveOrdine(ByVal ChiaveOrdine As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList

        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Ris As ArrayList = RecuperaRigheFatturaAccontoStornateDaChiaveOrdine(DBdata, Nothing, ChiaveOrdine, RecuperaNote, ModalitaRecuperaNote)
            DBdata.Close()

            Return Ris

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Reuses the caller's open connection and leaves it open, passing no transaction.
    ''' </summary>
    Public Function RecuperaRigheFatturaAccontoStornateDaChiaveOrdine(ByRef DBdata As OdbcConnection,
                                                                      ByVal ChiaveOrdine As Integer,
                                                                      ByVal RecuperaNote As Boolean,
                                                                      ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList

        Try

            Return RecuperaRigheFatturaAccontoStornateDaChiaveOrdine(DBdata, Nothing, ChiaveOrdine, RecuperaNote, ModalitaRecuperaNote)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Lists the rows whose CHIAVEORDINE is the given order, optionally with notes, inside the
    ''' caller's transaction when one is passed.
    ''' </summary>
    Public Function RecuperaRigheFatturaAccontoStornateDaChiaveOrdine(ByRef DBdata As OdbcConnection,
                                                                      ByRef DBdataTran As OdbcTransaction,
                                                                      ByVal ChiaveOrdine As Integer,
                                                                      ByVal RecuperaNote As Boolean,
                                                                      ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList

        Try
            Dim RisArray As New ArrayList

            ' Same filters as the invoice list: company match or blank DITTA, and only rows with a
            ' null or empty STATO.
            Dim queryString As String = "SELECT * FROM dt_fatfor_racst WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND CHIAVEORDINE=" & ChiaveOrdine

            Dim DBcommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then

                DBcommand = New System.Data.Odbc.OdbcCommand(queryString, DBdata)

            Else

                DBcommand = New System.Data.Odbc.OdbcCommand(queryString, DBdata, DBdataTran)

            End If
            DBcommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim DBAdapter As New OdbcDataAdapter(DBcommand)
            Dim DBtable As New DataTable

            DBAdapter.Fill(DBtable)

            Dim RigheDati As IEnumerator = DBtable.Rows.GetEnumerator

            Do While RigheDati.MoveNext

                Dim ArrayNote As ArrayList = Nothing
                If RecuperaNote Then
                    ArrayNote = PrelevaNoteRigaFatturaAccontoStornata(DBdata, DBdataTran, RigheDati.Current("CHIAVE"))
                End If

                RisArray.Add(RiempiStrutturaRigaFatturaAccontoStornata(RigheDati, ArrayNote))

            Loop

            Return RisArray

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

#End Region

#Region "Inserimento"

    ''' <summary>
    ''' Runs the whole insertion in a transaction of its own: it commits only when a positive key
    ''' comes back, otherwise rolls everything back and returns -1.
    ''' </summary>
    Public Function InserisciRigaFatturaAccontoStornata(ByVal ChiaveRigaAcconto As Integer,
                                                 ByVal ChiaveFattura As Integer,
                                                 ByVal Valore As Double,
                                                 ByVal TipoRiga As TipoRigaFatturaAcconto,
                                                 ByVal Nota As String,
                                                 ByVal AggiornaTestataFattura As Boolean,
                                                 ByVal AggiornareAvanzamentoStornoTestataFatturaAcconto As Boolean,
                                                 ByVal AggiornareAvanzamentoFatturazioneTestataOrdine As Boolean) As Integer

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            Dim Chiave As Integer = InserisciRigaFatturaAccontoStornata(DBdata,
                                                                    DBdataTran,
                                                                    ChiaveRigaAcconto,
                                                                    ChiaveFattura,
                                                                    Valore,
                                                                    TipoRiga,
                                                                    Nota,
                                                                    AggiornaTestataFattura,
                                                                    AggiornareAvanzamentoStornoTestataFatturaAcconto,
                                                                    AggiornareAvanzamentoFatturazioneTestataOrdine)

            ' The inner overload reports failure as -1 instead of throwing, so this check raises
            ' an exception to reach the rollback in the Catch block.
            If Chiave <= 0 Then
                Throw New Exception("er_InserisciRigaFatturaAccontoStornata")
            End If

            ' Commit has to come before Close, since closing a connection with a pending
            ' transaction rolls it back.
            DBdataTran.Commit()
            DBdata.Close()

            Return Chiave

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            ' DBdataTran is still Nothing if Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If

            Return -1

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Performs the insertion inside the caller's transaction and never commits or rolls back
    ''' itself. On any failure it returns -1, and the caller that owns DBdataTran must roll back,
    ''' because the writes made before the failure stay pending.
    ''' </summary>
    Public Function InserisciRigaFatturaAccontoStornata(ByRef DBdata As OdbcConnection,
                                                 ByRef DBdataTran As OdbcTransaction,
                                                 ByVal ChiaveRigaAcconto As Integer,
                                                 ByVal ChiaveFattura As Integer,
                                                 ByVal Valore As Double,
                                                 ByVal TipoRiga As TipoRigaFatturaAcconto,
                                                 ByVal Nota As String,
                                                 ByVal AggiornaTestataFattura As Boolean,
                                                 ByVal AggiornareAvanzamentoStornoTestataFatturaAcconto As Boolean,
                                                 ByVal AggiornareAvanzamentoFatturazioneTestataOrdine As Boolean) As Integer

        Try

            Dim UtilityOrdini As New FunzioniPegasoWeb(Login)

            Dim RigaFatturaAcconto As RigaFatturaAcconto = RecuperaRigaFatturaAcconto(DBdata,
                                                                                      DBdataTran,
                                                                                      ChiaveRigaAcconto,
                                                                                      False,
                                                                                      FunzioniCommenti.ModalitaRestituzioneNota.Html)

            ' Both the source acconto row and the target invoice header must exist; a non-positive
            ' key is taken as not found.
            If RigaFatturaAcconto.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaFatturaAcconto")
            End If

            Dim TestataFattura As TestataFatturaFornitore = RecuperaTestataFatturaFornitore(DBdata, DBdataTran, ChiaveFattura)

            If TestataFattura.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaFornitore")
            End If

            ' Assigning Nothing to a Decimal gives 0, so both amounts start at zero.
            Dim ValoreAssoluto As Double = 0
            Dim ValoreAssolutoVA As Decimal = Nothing

            ' Valore is either an amount or a percentage of the acconto row's absolute value. For
            ' example, 25 with PercentualeSulTotale on a row worth 800 gives 800 * 25 / 100 = 200.
            ' Any other TipoRiga leaves ValoreAssoluto at 0.
            Select Case TipoRiga

                Case TipoRigaFatturaAcconto.ValoreAssoluto

                    ValoreAssoluto = Valore

                Case TipoRigaFatturaAcconto.PercentualeSulTotale

                    ValoreAssoluto = RigaFatturaAcconto.ValoreAssoluto * Valore / 100

            End Select

            ' The currency amount divides by the target invoice's exchange rate. For example, 200
            ' with Cambio 0.8 gives 250. A zero rate is treated as no conversion, which also
            ' avoids dividing by zero.
            If TestataFattura.Cambio <> 0 Then
                ValoreAssolutoVA = ValoreAssoluto / TestataFattura.Cambio
            Else
                ValoreAssolutoVA = ValoreAssoluto
            End If

            ' The accounts start from the source acconto row. The variables, not the source
            ' fields, are what get stored, so any value CalcolaContiCont places in them takes
            ' effect.
            Dim ContoStandard As String = RigaFatturaAcconto.ContoStandard
            Dim CentroDiCosto As String = RigaFatturaAcconto.CentroDiCosto
            Dim VoceDiCosto As String = RigaFatturaAcconto.VoceDiCosto

            'CONTI E CENTRI DI COSTO
            If Not UtilityOrdini.CalcolaContiCont(DBdata, DBdataTran, FunzioniAnagrafiche.TipoCausale.Acquisto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Transito, ContoStandard, CentroDiCosto, VoceDiCosto, "", "", TestataFattura.Causale, False, False, (TestataFattura.CodiceElemento & "").Trim) Then
                Throw New Exception("er_CalcolaContiContRigatransito")
            End If

            ' Invoice, order and order type of the source acconto row are stored together with the
            ' target invoice's currency and rate. Valore is stored as given, so it stays a
            ' percentage when TipoRiga says so.
            Dim Ris As Integer = InserisciRigaFatturaAccontoStornata_Dati(DBdata,
                                                                   DBdataTran,
                                                                   ChiaveRigaAcconto,
                                                                   RigaFatturaAcconto.ChiaveFattura,
                                                                   RigaFatturaAcconto.ChiaveOrdine,
                                                                   RigaFatturaAcconto.TipoOrdine,
                                                                   ChiaveFattura,
                                                                   Valore,
                                                                   TipoRiga,
                                                                   ValoreAssoluto,
                                                                   RigaFatturaAcconto.RiferimentiCommesse,
                                                                   ContoStandard,
                                                                   CentroDiCosto,
                                                                   VoceDiCosto,
                                                                   TestataFattura.Valuta,
                                                                   CDec(TestataFattura.Cambio),
                                                                   ValoreAssolutoVA)

            If Ris <= 0 Then
                Throw New Exception("er_InserisciRigaFatturaAcconto_Dati")
            End If

            ' The caller's note is optional; a blank or Nothing note is skipped.
            If (Nota & "").Trim <> "" Then
                If Not InserisciNotaRigaFatturaAccontoStornata(DBdata, DBdataTran, Ris, Nota, False) Then
                    Throw New Exception("er_InserisciNotaRigaFatturaAcconto")
                End If
            End If

            ' The notes of the source acconto row are copied onto the new row, keeping each note's
            ' RIPORTASUFATTURA flag. The list created by New is replaced by the fetched one
            ' straight away.
            Dim ListaNoteRigaFatturaAccontoStornata As New ArrayList
            ListaNoteRigaFatturaAccontoStornata = PrelevaNoteRigaFatturaAcconto(DBdata, DBdataTran, RigaFatturaAcconto.Chiave)

            If ListaNoteRigaFatturaAccontoStornata.Count > 0 Then
                For Each NotaRiga As FunzioniCommenti.Nota In ListaNoteRigaFatturaAccontoStornata
                    If Not InserisciNotaRigaFatturaAccontoStornata(DBdata, DBdataTran, Ris, NotaRiga.pa, NotaRiga.CampiCodice("RIPORTASUFATTURA")) Then
                        Throw New Exception("er_inseriscinotaFatturaAccontoStornata")
                    End If
                Next
            End If

            ' Records the new amounts against the source acconto row in both the invoice value and
            ' the currency value.
            If Not AggiornaAvanzamentoStornoRigaFatturaAcconto(DBdata, DBdataTran, ChiaveRigaAcconto, ValoreAssoluto, ValoreAssolutoVA) Then
                Throw New Exception("er_AggiornaAvanzamentoStornoRigaFatturaAcconto_" & ChiaveRigaAcconto)
            End If

            ' Recomputing the target invoice header is optional. A caller inserting several rows
            ' can pass False and update the header once at the end.
            If AggiornaTestataFattura Then
                If Not AggiornaTestataFatturaFornitore(DBdata, DBdataTran, ChiaveFattura, True, "inserisciriga", True, True, True, True) Then
                    Throw New Exception("er_AggiornaTestataFatturaFornitore_" & ChiaveFattura)
                End If
            End If

            ' Updates the header of the invoice the acconto row belongs to, not the invoice
            ' receiving the new row.
            If AggiornareAvanzamentoStornoTestataFatturaAcconto Then
                If Not AggiornaAvanzamentoStornoTestataFatturaAcconto(DBdata, DBdataTran, RigaFatturaAcconto.ChiaveFattura) Then
                    Throw New Exception("er_AggiornaAvanzamentoStornoTestataFatturaAcconto_" & RigaFatturaAcconto.ChiaveFattura)
                End If
            End If

            ' Only purchase and ContoLavoro orders have a progress update; for Produzione or
            ' NONSETTATO nothing happens here.
            If AggiornareAvanzamentoFatturazioneTestataOrdine Then
                If RigaFatturaAcconto.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Acquisto Then
                    Dim UtilityOrdAcq As New FunzioniOrdiniAcquisto(Login)
                    If Not UtilityOrdAcq.AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto(DBdata,
                                                                                              DBdataTran,
                                                                                              RigaFatturaAcconto.ChiaveOrdine) Then
                        Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto_" & RigaFatturaAcconto.ChiaveOrdine)
                    End If
                ElseIf RigaFatturaAcconto.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ContoLavoro Then
                    Dim UtilityOrdCL As New FunzioniOrdiniContoLavoro(Login)
                    If Not UtilityOrdCL.AggiornaAvanzamentoFatturazioneTestataOrdineContoLavoro(DBdata,
                                                                                                 DBdataTran,
                                                                                                 RigaFatturaAcconto.ChiaveOrdine) Then
                        Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataOrdineContoLavoro_" & RigaFatturaAcconto.ChiaveOrdine)
                    End If
                End If
            End If

            ' Ris is the key of the new dt_fatfor_racst row, which the outer overload checks to be
            ' positive before committing.
            Return Ris

        Catch ex As Exception

            ' No rollback here: the transaction belongs to the caller, who sees -1 and has to roll
            ' it back.
            Utility.LogRecord(ex, Login.Utente)
            Return -1

        End Try

    End Function

#End Region

#End Region

End Class
