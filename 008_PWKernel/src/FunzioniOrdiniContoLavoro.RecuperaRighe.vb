' Loads work-order lines for contract work ("conto lavoro") from the dt_ordter_rows table over
' ODBC and maps each database row into a RigaOrdineContoLavoro object. The public fetch methods
' come in layers: the outer overload opens its own connection, the middle one takes an open
' connection, and the innermost one takes a connection plus an optional transaction and does the
' real query. The innermost methods walk the filled DataTable with an enumerator and hand each
' positioned row to RiempiStrutturaRigaOrdineContoLavoro. When the flags ask for it, they also
' load the row's notes and bills of materials through the same connection and transaction. Every
' public method logs any exception and returns Nothing instead of throwing.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniContoLavoro
#Region " Variabili private "
#End Region
#Region " Funzioni Private "
    ''' <summary>
    ''' Builds one RigaOrdineContoLavoro from the row the enumerator currently points at, so the
    ''' caller must already have called MoveNext and got True. Any exception, such as a failed
    ''' conversion or Boolean.Parse, is logged and turns the whole result into Nothing.
    ''' </summary>
    Public Function RiempiStrutturaRigaOrdineContoLavoro(ByVal RigheDati As System.Collections.IEnumerator, ByVal DistinteRiga As System.Collections.ArrayList, ByVal ArrayNote As System.Collections.ArrayList) As RigaOrdineContoLavoro
        Try
            Dim RigaOrdine As New RigaOrdineContoLavoro
            RigaOrdine.Chiave = RigheDati.Current("CHIAVE")
            RigaOrdine.ChiaveOrdine = RigheDati.Current("CHIAVEORDINE")
            RigaOrdine.NumeroOrdine = RigheDati.Current("NUMEROORDINE")
            RigaOrdine.DataOrdine = RigheDati.Current("DATAORDINE")
            RigaOrdine.RigaOrdine = RigheDati.Current("RIGAORDINE")
            RigaOrdine.Fornitore = RigheDati.Current("CODICEFORNITORE")
            RigaOrdine.Causale = RigheDati.Current("CAUSALE")
            RigaOrdine.DataConsegnaRichiesta = RigheDati.Current("DATACONSEGNARICHIESTA")
            RigaOrdine.DataConsegnaConfermata = RigheDati.Current("DATACONSEGNACONFERMATA")
            RigaOrdine.DataCreazioneRiga = RigheDati.Current("DATACREAZIONERIGA")
            RigaOrdine.TipoRiga = RigheDati.Current("TIPORIGA")
            RigaOrdine.Prodotto = RigheDati.Current("CODICEPRODOTTO")
            RigaOrdine.Magazzino = RigheDati.Current("MAGAZZINO")
            RigaOrdine.UnitaMisura = RigheDati.Current("UM")
            RigaOrdine.Quantita = RigheDati.Current("QUANTITA")
            RigaOrdine.Valuta = RigheDati.Current("VALUTA")
            RigaOrdine.Prezzo = RigheDati.Current("PREZZO")
            RigaOrdine.Sconto1 = RigheDati.Current("SCONTO1")
            RigaOrdine.Sconto2 = RigheDati.Current("SCONTO2")
            RigaOrdine.Sconto3 = RigheDati.Current("SCONTO3")
            RigaOrdine.Sconto4 = RigheDati.Current("SCONTO4")
            RigaOrdine.Sconto5 = RigheDati.Current("SCONTO5")
            RigaOrdine.Sconto6 = RigheDati.Current("SCONTO6")
            RigaOrdine.Sconto7 = RigheDati.Current("SCONTO7")
            RigaOrdine.Sconto8 = RigheDati.Current("SCONTO8")
            RigaOrdine.Sconto9 = RigheDati.Current("SCONTO9")
            RigaOrdine.ConfermaPrz = RigheDati.Current("PREZZODADEFINIRE")
            RigaOrdine.Riferimenti = RigheDati.Current("RIFERIMENTI")
            RigaOrdine.DataRiferimenti = RigheDati.Current("DATARIFERIMENTI")
            ' Appending "" turns a DBNull into an empty string before trimming and upper-casing,
            ' so a null status lands in Case Else. For example, " p " becomes "P", which maps to
            ' Parziale.
            Select Case CType(RigheDati.Current("AVANZAMETOBOLLETTAZIONE") & "", String).ToString.Trim.ToUpper
                Case "N"
                    RigaOrdine.AvanzamentoBollettazione = AvanzamentoOrdineContoLavoro.NonIniziata
                Case "P"
                    RigaOrdine.AvanzamentoBollettazione = AvanzamentoOrdineContoLavoro.Parziale
                Case "C"
                    RigaOrdine.AvanzamentoBollettazione = AvanzamentoOrdineContoLavoro.Completata
                Case Else
                    ' An unknown or empty billing status code is treated as not started rather
                    ' than rejected.
                    RigaOrdine.AvanzamentoBollettazione = AvanzamentoOrdineContoLavoro.NonIniziata
            End Select
            RigaOrdine.ValoreBollettato = RigheDati.Current("VALOREBOLLETTATO")
            RigaOrdine.DataArrivoEffettivo = RigheDati.Current("DATAARRIVOEFFETTIVO")
            RigaOrdine.QuantitaRicevuta = RigheDati.Current("QUANTITARICEVUTA")
            ' The invoicing status uses the same N/P/C mapping as billing, with the same fallback
            ' to NonIniziata.
            Select Case CType(RigheDati.Current("AVANZAMETOFATTURAZIONE") & "", String).ToString.Trim.ToUpper
                Case "N"
                    RigaOrdine.AvanzamentoFatturazione = AvanzamentoOrdineContoLavoro.NonIniziata
                Case "P"
                    RigaOrdine.AvanzamentoFatturazione = AvanzamentoOrdineContoLavoro.Parziale
                Case "C"
                    RigaOrdine.AvanzamentoFatturazione = AvanzamentoOrdineContoLavoro.Completata
                Case Else
                    RigaOrdine.AvanzamentoFatturazione = AvanzamentoOrdineContoLavoro.NonIniziata
            End Select
            RigaOrdine.ValoreFatturato = RigheDati.Current("VALOREFATTURATO")
            RigaOrdine.QuantitaEvasa = RigheDati.Current("QUANTITAEVASA")
            RigaOrdine.CodiceCommessa = RigheDati.Current("CODICECOMMESSA")
            'Verifica se creare componente in commessa 
            RigaOrdine.CreaComponenteInCommessa = False
            ' Parsing runs only when the column holds a non-blank value; a null or blank value
            ' keeps the False default. Boolean.Parse accepts only "True" or "False" in any case,
            ' so any other text throws and the method returns Nothing.
            If (RigheDati.Current("CREACOMPONENTEINCOMMESSA") & "").trim <> "" Then
                RigaOrdine.CreaComponenteInCommessa = Boolean.Parse(RigheDati.Current("CREACOMPONENTEINCOMMESSA"))
            End If
            'Aggiungo i campi nuove riga dopo modifica in commessa
            RigaOrdine.VoceDiCosto = RigheDati.Current("VOCEDICOSTO")
            RigaOrdine.FaseLavorazione = RigheDati.Current("FASELAVORAZIONE")
            RigaOrdine.LineaProduzione = RigheDati.Current("LINEAPRODUZIONE")
            RigaOrdine.ChiaveOrdineProduzione = RigheDati.Current("CHIAVEORDINEPRODUZIONE")
            RigaOrdine.ChiaveFaseProduzione = RigheDati.Current("CHIAVEFASEPRODUZIONE")

            RigaOrdine.SaldaRigaOrdine = False
            ' Same rule as CreaComponenteInCommessa: a blank or null value means False, and any
            ' other value must parse as a Boolean.
            If (RigheDati.Current("SALDARIGAORDINE") & "").ToString.Trim <> "" Then
                RigaOrdine.SaldaRigaOrdine = Boolean.Parse(RigheDati.Current("SALDARIGAORDINE"))
            End If

            ' ArrayList.Clone makes a shallow copy, so the row gets its own list, while the
            ' element objects are shared with the caller's list. A Nothing argument leaves the
            ' property untouched.
            If DistinteRiga IsNot Nothing Then
                RigaOrdine.DistinteRiga = DistinteRiga.Clone
            End If
            If ArrayNote IsNot Nothing Then
                RigaOrdine.ListaNote = ArrayNote.Clone
            End If
            ' Unlike the status columns, this code is trimmed but not upper-cased, so a lowercase
            ' "m" falls to Case Else and becomes Lavorazione.
            Select Case (RigheDati.Current("TIPOORDINE") & "").trim
                Case "L"
                    RigaOrdine.TipoOrdine = TipoOrdineContoLavoroAAA.Lavorazione
                Case "M"
                    RigaOrdine.TipoOrdine = TipoOrdineContoLavoroAAA.Montaggio
                Case "N"
                    RigaOrdine.TipoOrdine = TipoOrdineContoLavoroAAA.Manutenzione
                Case Else
                    RigaOrdine.TipoOrdine = TipoOrdineContoLavoroAAA.Lavorazione
            End Select
            RigaOrdine.DataAppr = RigheDati.Current("DATAAPPR")
            RigaOrdine.DescProdotto = RigheDati.Current("DESCPRODOTTO")
            RigaOrdine.ChiaveOrdPrgOri = RigheDati.Current("CHIAVEORDPRGORI")
            RigaOrdine.ChiaveRigaPrgOri = RigheDati.Current("CHIAVERIGAPRGORI")
            RigaOrdine.AvanQtaConfPrg = RigheDati.Current("AVANQTACONFPRG")
            RigaOrdine.CodiceIVA = RigheDati.Current("CODICEIVA")
            RigaOrdine.Priorita = RigheDati.Current("PRIORITA")
            RigaOrdine.DataFattibileDal = RigheDati.Current("DATAFATTIBILEDAL")
            RigaOrdine.CentroDiCosto = RigheDati.Current("CENTRODICOSTO")
            RigaOrdine.TempoPrevisto = RigheDati.Current("TEMPOPREVISTO")
            RigaOrdine.PrezzoScontato = RigheDati.Current("PREZZOSCONTATO")
            RigaOrdine.PrezzoScontatoVa = RigheDati.Current("PREZZOSCONTATOVA")
            Return RigaOrdine
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Splits a row-type filter such as "'A', B ,'O''K'" into the values A, B and O'K. Single
    ''' quotes mark a literal in which commas and spaces are kept, and a doubled quote stands for
    ''' one quote. Outside quotes, whitespace is dropped and each comma ends a value.
    ''' </summary>
    Private Shared Function ElementiFiltroTipoRiga(ByVal Filtro As String) As System.Collections.Generic.List(Of String)
        Dim valori As New System.Collections.Generic.List(Of String)
        Dim corrente As New System.Text.StringBuilder
        Dim inApici As Boolean = False
        Dim i As Integer = 0
        ' Scans with a manual index instead of For Each because the doubled-quote case has to
        ' consume two characters at once.
        While i < Filtro.Length
            Dim c As Char = Filtro(i)
            If inApici Then
                If c = "'"c Then
                    ' Inside quotes, '' appends a single quote and skips the second one. A lone
                    ' quote closes the literal, and the following characters go on building the
                    ' same value until a comma.
                    If i + 1 < Filtro.Length AndAlso Filtro(i + 1) = "'"c Then
                        corrente.Append("'"c)
                        i += 1
                    Else
                        inApici = False
                    End If
                Else
                    corrente.Append(c)
                End If
            ElseIf c = "'"c Then
                inApici = True
            ElseIf c = ","c Then
                ' An empty segment is kept as a value: "A,,B" gives A, an empty string, and B, and
                ' a trailing comma adds a final empty string.
                valori.Add(corrente.ToString)
                corrente.Clear()
            ElseIf Not Char.IsWhiteSpace(c) Then
                corrente.Append(c)
            End If
            i += 1
        End While
        ' The last value is always added even without a closing comma, so the result is never
        ' empty. An unclosed quote keeps the rest of the text, commas included, as one value.
        valori.Add(corrente.ToString)
        Return valori
    End Function
#End Region
#Region "Funzioni Login"
    ''' <summary>
    ''' Opens a dedicated connection from Login.DBAziendaString, fetches the line without a
    ''' transaction, and closes the connection on every path.
    ''' </summary>
    Public Function RecuperaRigaOrdineContoLavoro(ByVal Chiave As Integer, ByVal RecuperaDistinteRiga As Boolean, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaOrdineContoLavoro
        Dim dbData As New OdbcConnection
        Try
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()
            Dim result As RigaOrdineContoLavoro
            Dim DBdataTran As OdbcTransaction = Nothing
            result = RecuperaRigaOrdineContoLavoro(dbData, DBdataTran, Chiave, RecuperaDistinteRiga, RecuperaNote, ModalitaRecuperaNote)
            dbData.Close()
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' The Finally block covers a failure after Open, where the explicit Close in the Try
            ' block was skipped.
            If dbData.State <> ConnectionState.Closed Then dbData.Close()
        End Try
    End Function
    ''' <summary>
    ''' The caller owns the connection and must have opened it; this overload runs outside any
    ''' transaction by passing Nothing.
    ''' </summary>
    Public Function RecuperaRigaOrdineContoLavoro(ByRef DBdata As OdbcConnection _
                                                  , ByVal Chiave As Integer _
                                                  , Optional ByVal RecuperaDistinteRiga As Boolean = False _
                                                  , Optional ByVal RecuperaNote As Boolean = False _
                                                  , Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As RigaOrdineContoLavoro

        Try
            Return RecuperaRigaOrdineContoLavoro(DBdata, Nothing, Chiave, RecuperaDistinteRiga, RecuperaNote, ModalitaRecuperaNote)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Fetches the line whose CHIAVE equals Chiave for the current company. The connection must be
    ''' open, and DBdataTran, when it is not Nothing, must belong to it so that the notes and bills
    ''' of materials are read in the same transaction.
    ''' </summary>
    Public Function RecuperaRigaOrdineContoLavoro(ByRef DBdata As OdbcConnection _
                                                  , ByRef DBdataTran As OdbcTransaction _
                                                  , ByVal Chiave As Integer _
                                                  , Optional ByVal RecuperaDistinteRiga As Boolean = False _
                                                  , Optional ByVal RecuperaNote As Boolean = False _
                                                  , Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As RigaOrdineContoLavoro

        Try
            Dim rigaOrdine As New RigaOrdineContoLavoro
            ' The key is concatenated straight into the SQL; because Chiave is an Integer, only
            ' digits can reach the text. This query does not filter on STATO, unlike the list
            ' query, so it can return lines that the list leaves out.
            Dim strsql As String = "SELECT * FROM dt_ordter_rows WHERE DITTA=?" & " AND" & _
                                   " CHIAVE=" & Chiave
            Dim cmdBill As OdbcCommand = Nothing
            If Not DBdataTran Is Nothing Then
                cmdBill = New OdbcCommand(strsql, DBdata, DBdataTran)
            Else
                cmdBill = New OdbcCommand(strsql, DBdata)
            End If
            ' ODBC binds parameters by position to the ? placeholders, so the name "@DITTA" is
            ' only a label.
            cmdBill.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim daBill As New OdbcDataAdapter(cmdBill)
            Dim dtBill As New DataTable
            daBill.Fill(dtBill)
            Dim riga As IEnumerator = dtBill.Rows.GetEnumerator
            Dim lista As ArrayList = Nothing
            Dim distinta As ArrayList = Nothing
            ' Each matching row overwrites rigaOrdine, so the last one read wins. When no row
            ' matches, the method returns the empty object created above, not Nothing.
            While riga.MoveNext
                'cerca le note associate
                If RecuperaNote Then
                    lista = RecuperaNoteRigaOrdine(DBdata, DBdataTran, riga.Current("CHIAVE"), ModalitaRecuperaNote)
                End If
                'Cerca le distinte
                If RecuperaDistinteRiga Then
                    distinta = RecuperaDistinteRigaOrdineContoLavoro(DBdata, DBdataTran, riga.Current("CHIAVE"), "")
                End If
                ' If mapping fails, this returns Nothing for the row and that Nothing becomes the
                ' result.
                rigaOrdine = RiempiStrutturaRigaOrdineContoLavoro(riga, distinta, lista)
            End While
            Return rigaOrdine
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Ottiene tutte le righe relative a un ordine di lavoro. 
    ''' </summary>
    Public Function RecuperaRigheOrdineContoLavoro(ByVal ChiaveOrdine As Integer _
                                                   , ByVal RecuperaDistinteRiga As Boolean _
                                                   , ByVal RecuperaNote As Boolean _
                                                   , ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota _
                                                   , Optional ByVal FiltroTipoRiga As String = "") As ArrayList

        ' Same connection-owning wrapper as the single-line fetch, delegating to the overload that
        ' takes a connection.
        Dim dbData As New OdbcConnection
        Try
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()
            Dim result As ArrayList = RecuperaRigheOrdineContoLavoro(dbData, ChiaveOrdine, RecuperaDistinteRiga, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
            dbData.Close()
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If dbData.State <> ConnectionState.Closed Then dbData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Ottiene tutte le righe relative a un ordine di lavoro. 
    ''' </summary>
    Public Function RecuperaRigheOrdineContoLavoro(ByRef DBdata As OdbcConnection _
                                                   , ByVal ChiaveOrdine As Integer _
                                                   , ByVal RecuperaDistinteRiga As Boolean _
                                                   , ByVal RecuperaNote As Boolean _
                                                   , ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota _
                                                   , Optional ByVal FiltroTipoRiga As String = "") As ArrayList

        Try
            ' Passes Nothing as the transaction so the query runs outside any transaction.
            Return RecuperaRigheOrdineContoLavoro(DBdata, Nothing, ChiaveOrdine, RecuperaDistinteRiga, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every line of the order whose STATO is empty, optionally limited to the row types in
    ''' FiltroTipoRiga, ordered by line number and then by the reference fields. No match gives an
    ''' empty list; an error gives Nothing.
    ''' </summary>
    Public Function RecuperaRigheOrdineContoLavoro(ByRef DBdata As OdbcConnection _
                                                   , ByRef DBdataTran As OdbcTransaction _
                                                   , ByVal ChiaveOrdine As Integer _
                                                   , ByVal RecuperaDistinteRiga As Boolean _
                                                   , ByVal RecuperaNote As Boolean _
                                                   , ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota _
                                                   , Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Try
            Dim arrayReturn As New ArrayList
            'leggi i dati della una riga
            Dim strsql As String = "SELECT * FROM dt_ordter_rows WHERE STATO='' AND CHIAVEORDINE=" & ChiaveOrdine
            Dim valoriTipoRiga As System.Collections.Generic.List(Of String) = Nothing
            ' A Nothing filter compares equal to "" in VB, so ElementiFiltroTipoRiga never
            ' receives Nothing. For example, "'A','B'" produces " AND TIPORIGA IN (?,?)".
            If FiltroTipoRiga <> "" Then
                valoriTipoRiga = ElementiFiltroTipoRiga(FiltroTipoRiga)
                Dim segnaposti As New System.Text.StringBuilder
                ' One ? is written per parsed value, so the placeholder count matches the number
                ' of parameters added below.
                For i As Integer = 0 To valoriTipoRiga.Count - 1
                    If i > 0 Then segnaposti.Append(",")
                    segnaposti.Append("?")
                Next
                strsql &= " AND TIPORIGA IN (" & segnaposti.ToString & ")"
            End If
            strsql &= " ORDER BY RIGAORDINE,RIFERIMENTI,DATARIFERIMENTI"
            Dim cmdBill As OdbcCommand = Nothing
            If Not DBdataTran Is Nothing Then
                cmdBill = New OdbcCommand(strsql, DBdata, DBdataTran)
            Else
                cmdBill = New OdbcCommand(strsql, DBdata)
            End If
            ' Parameters are added in the same order as the placeholders because ODBC binds them
            ' by position, not by name.
            If valoriTipoRiga IsNot Nothing Then
                For i As Integer = 0 To valoriTipoRiga.Count - 1
                    cmdBill.Parameters.AddWithValue("@TIPORIGA" & i, valoriTipoRiga(i))
                Next
            End If
            Dim daBill As New OdbcDataAdapter(cmdBill)
            Dim dtBill As New DataTable
            daBill.Fill(dtBill)
            Dim riga As IEnumerator = dtBill.Rows.GetEnumerator
            Dim lista As ArrayList = Nothing
            Dim distinta As ArrayList = Nothing
            ' lista and distinta are reloaded for every row when their flags are set, so each line
            ' gets its own notes and bills of materials. When a flag is off, the matching list
            ' stays Nothing.
            While riga.MoveNext
                'cerca le note associate
                If RecuperaNote Then
                    lista = RecuperaNoteRigaOrdine(DBdata, DBdataTran, riga.Current("CHIAVE"), ModalitaRecuperaNote)
                End If
                'Cerca le distinte
                If RecuperaDistinteRiga Then
                    distinta = RecuperaDistinteRigaOrdineContoLavoro(DBdata, DBdataTran, riga.Current("CHIAVE"), "")
                End If
                ' A row that fails to map is still added as Nothing, which keeps list positions
                ' aligned with the query result; callers must expect Nothing entries.
                arrayReturn.Add(RiempiStrutturaRigaOrdineContoLavoro(riga, distinta, lista))
            End While
            Return arrayReturn
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region
End Class
