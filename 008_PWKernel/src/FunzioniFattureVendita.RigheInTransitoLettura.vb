' Reads staged sales-invoice rows from dt_fatven_tran and turns each database row into a
' RigaFatturaInTransito, optionally with its notes attached. Every public reader comes in three
' forms: one opens its own company connection, one takes a caller's connection, and one also takes
' a transaction; the first two pass Nothing for the transaction to the third, which does the work.
' The full readers build the query, fill a DataTable, fetch each row's notes with
' PrelevaNoteRigaInTransito when asked, and hand the row enumerator to
' RiempiStrutturaRigaFatturaVenditaInTransito. Errors are logged with the current user and
' reported as Nothing rather than thrown.
Imports System.Data.Odbc
Imports System.Web.HttpContext
Imports TelnoVan.TelnoVan
Imports PWBaseObject.PWBaseObject
Partial Public Class FunzioniFattureVendita
#Region "[Righe Fattura in Transito]"
    ''' <summary>
    ''' Maps the row the enumerator currently points at; the caller must already have called
    ''' MoveNext, and the enumerator is never advanced here. Any failed conversion, such as a DBNull
    ''' that CStr or CInt cannot take, is logged and makes the whole row come back as Nothing.
    ''' </summary>
    Private Function RiempiStrutturaRigaFatturaVenditaInTransito(ByVal RigheDati As IEnumerator, ByVal ArrayNote As ArrayList) As RigaFatturaInTransito
        Try
            Dim RigaFattura As New RigaFatturaInTransito

            RigaFattura.Chiave = CInt(RigheDati.Current.Item("CHIAVE"))
            RigaFattura.TipoProdotto = CStr(RigheDati.Current.Item("TIPOPRODOTTO"))
            RigaFattura.CodiceIntestatario = CStr(RigheDati.Current.Item("INTESTATARIO"))
            RigaFattura.ClienteFatturazione = CStr(RigheDati.Current.Item("CLIENTEFATTURAZIONE"))
            RigaFattura.ClienteSpedizione = CStr(RigheDati.Current.Item("CLIENTESPEDIZIONE"))
            RigaFattura.IndirizzoAlternativo = CStr(RigheDati.Current.Item("INDIRIZZOALTERNATIVO"))
            RigaFattura.Valuta = CStr(RigheDati.Current.Item("VALUTA"))
            RigaFattura.CausaleVendita = CStr(RigheDati.Current.Item("CAUSALE"))
            ' TIPORIGA holds the TipoRigaCicloAttivo value as the staging insert writes it.
            RigaFattura.TipoRiga = CInt(RigheDati.Current.Item("TIPORIGA"))
            RigaFattura.Magazzino = CStr(RigheDati.Current.Item("MAGAZZINO"))
            RigaFattura.Prodotto = CStr(RigheDati.Current.Item("CODICEARTICOLO"))
            RigaFattura.DescrizioneProdotto = CStr(RigheDati.Current.Item("DESCRIZIONEARTICOLO"))
            RigaFattura.UnitaMisura = CStr(RigheDati.Current.Item("UM"))
            RigaFattura.Quantita = CDec(RigheDati.Current.Item("QUANTITA"))
            RigaFattura.Prezzo = CDec(RigheDati.Current.Item("PREZZO"))
            RigaFattura.Sconto1 = CDec(RigheDati.Current.Item("SCONTO1"))
            RigaFattura.Sconto2 = CDec(RigheDati.Current.Item("SCONTO2"))
            RigaFattura.Sconto3 = CDec(RigheDati.Current.Item("SCONTO3"))
            RigaFattura.Sconto4 = CDec(RigheDati.Current.Item("SCONTO4"))
            RigaFattura.Sconto5 = CDec(RigheDati.Current.Item("SCONTO5"))
            RigaFattura.Sconto6 = CDec(RigheDati.Current.Item("SCONTO6"))
            RigaFattura.Sconto7 = CDec(RigheDati.Current.Item("SCONTO7"))
            RigaFattura.Sconto8 = CDec(RigheDati.Current.Item("SCONTO8"))
            RigaFattura.Sconto9 = CDec(RigheDati.Current.Item("SCONTO9"))
            RigaFattura.ScontoNC = CDec(RigheDati.Current.Item("SCONTONC"))

            RigaFattura.Riferimenti = CStr(RigheDati.Current.Item("RIFERIMENTICLIENTE"))
            RigaFattura.DataRiferimenti = CInt(RigheDati.Current.Item("DATARIFERIMENTICLIENTE"))
            RigaFattura.ChiaveOrdine = CInt(RigheDati.Current.Item("CHIAVEORDINE"))
            RigaFattura.ChiaveRigaOrdine = CInt(RigheDati.Current.Item("CHIAVERIGAORDINE"))
            RigaFattura.ChiaveDDT = CInt(RigheDati.Current.Item("CHIAVEDDT"))
            RigaFattura.ChiaveRigaDDT = CInt(RigheDati.Current.Item("CHIAVERIGADDT"))
            RigaFattura.DataConsegnaRichiesta = CInt(RigheDati.Current.Item("DATACONSEGNARICHIESTA"))
            RigaFattura.DataCreazione = CInt(RigheDati.Current.Item("DATACREAZIONERIGA"))
            RigaFattura.CodiceIva = CStr(RigheDati.Current.Item("CODICEIVA"))
            ' Unlike the neighbouring CDec fields, PESO is turned into text first and then parsed
            ' with Decimal.Parse, which reads it with the current culture's number format.
            RigaFattura.Peso = Decimal.Parse(CStr(RigheDati.Current.Item("PESO")))
            RigaFattura.Colli = CDec(RigheDati.Current.Item("COLLI"))
            RigaFattura.Capozona = CStr(RigheDati.Current.Item("CAPOZONA"))
            RigaFattura.ProvvigioneCapozona = CDec(RigheDati.Current.Item("PROVVIGIONECAPOZONA"))
            RigaFattura.Agente = CStr(RigheDati.Current.Item("AGENTE"))
            RigaFattura.ProvvigioneAgente = CDec(RigheDati.Current.Item("PROVVIGIONEAGENTE"))
            RigaFattura.Negozio = CStr(RigheDati.Current.Item("NEGOZIO"))
            RigaFattura.ProvvigioneNegozio = CDec(RigheDati.Current.Item("PROVVIGIONENEGOZIO"))
            RigaFattura.Promozione = CInt(RigheDati.Current.Item("PROMOZIONE"))             'indica il numero di confezione del prodotto
            RigaFattura.DistintaBase = CStr(RigheDati.Current.Item("DISTINTABASE"))         'indica la chiave del prodotto del kit. Verrà compilato il dato solo per i prodotti figlio del PROMOZIONE
            RigaFattura.Coupon = CInt(RigheDati.Current.Item("COUPON"))
            RigaFattura.Omaggio = CBool(RigheDati.Current.Item("OMAGGIO"))
            RigaFattura.Kkit = CInt(RigheDati.Current.Item("KKIT"))
            ' The note list is cloned, a shallow copy, so each row owns its own ArrayList; with no
            ' notes requested the field keeps the structure's default.
            If ArrayNote IsNot Nothing Then RigaFattura.ListaNote = CType(ArrayNote.Clone, ArrayList)
            RigaFattura.CentroDiCosto = CStr(RigheDati.Current.Item("CENTRODICOSTO"))
            RigaFattura.VoceDiCosto = CStr(RigheDati.Current.Item("VOCEDICOSTO"))
            RigaFattura.ContoStandard = CStr(RigheDati.Current.Item("CONTOSTANDARD"))
            RigaFattura.Commessa = CStr(RigheDati.Current.Item("COMMESSA"))
            RigaFattura.UMVendita = CStr(RigheDati.Current.Item("UMVEN"))
            RigaFattura.QuantitaVendita = CDec(RigheDati.Current.Item("QTAVEN"))
            RigaFattura.PrezzoVendita = CDec(RigheDati.Current.Item("PRZVEN"))
            RigaFattura.MadeIn = CType(RigheDati.Current.Item("MADEIN"), String)
            ' ORIPREFEU is stored as an integer and cast directly to the OriginePreferenziale
            ' enum.
            RigaFattura.OriPrefEu = CType(CInt(RigheDati.Current.Item("ORIPREFEU")), FunzioniProdotti.OriginePreferenziale)
            RigaFattura.ProporzionaValoreSuFatt = CType(RigheDati.Current.Item("PROPORZIONAVALORESUFATT"), Decimal)

            Return RigaFattura
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection: it opens one on the company database, delegates with no transaction,
    ''' and closes it.
    ''' </summary>
    Public Function RecuperaRigheFattureVenditaInTransito(ByVal Intestatario As String, ByVal Causale As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Dim DBaccess As New OdbcConnection
        Try

            DBaccess.ConnectionString = Login.DBAziendaString
            DBaccess.Open()
            ' The result is assigned to the function name, so Exit Function below returns it.
            RecuperaRigheFattureVenditaInTransito = RecuperaRigheFattureVenditaInTransito(DBaccess, Nothing, Intestatario, Causale, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
            DBaccess.Close()
            Exit Function
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            ' Reached after an exception as well, so the connection is closed on every path.
            If Not DBaccess.State = ConnectionState.Closed Then DBaccess.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection but no transaction.
    ''' </summary>
    Public Function RecuperaRigheFattureVenditaInTransito(ByRef DBdata As Odbc.OdbcConnection, ByVal Intestatario As String, ByVal Causale As String, Optional ByVal RecuperaNote As Boolean = True, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Try
            RecuperaRigheFattureVenditaInTransito = RecuperaRigheFattureVenditaInTransito(DBdata, Nothing, Intestatario, Causale, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Only rows of the current company (Login.Azienda) with an empty STATO and the given holder
    ''' are read; Causale and FiltroTipoRiga narrow the set further when not empty.
    ''' </summary>
    Public Function RecuperaRigheFattureVenditaInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Intestatario As String, ByVal Causale As String, Optional ByVal RecuperaNote As Boolean = True, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        'da usare quando devo recuperare le righe dalle tabelle dt_fatven_tran delle fatture da tiket
        Try
            Dim ArrayRisultato As New ArrayList
            Dim StringaSql As String = "SELECT * FROM dt_fatven_tran " & _
             "WHERE DITTA=? AND STATO=''"


            ' Each TIPORIGA filter value becomes its own ? placeholder and parameter rather than
            ' text in the SQL.
            Dim ValoriTipoRiga As New System.Collections.Generic.List(Of String)
            If FiltroTipoRiga <> "" Then
                Dim Segnaposti As New System.Collections.Generic.List(Of String)
                ' The filter is a comma list; each item is trimmed, and an item wrapped in single
                ' quotes is unquoted with doubled quotes collapsed. For example "'1', 2,'A''B'"
                ' yields 1, 2 and A'B and the clause TIPORIGA IN (?,?,?).
                For Each Valore As String In FiltroTipoRiga.Split(","c)
                    Dim ValoreTipoRiga As String = Valore.Trim
                    If ValoreTipoRiga.Length >= 2 AndAlso ValoreTipoRiga.StartsWith("'") AndAlso ValoreTipoRiga.EndsWith("'") Then
                        ValoreTipoRiga = ValoreTipoRiga.Substring(1, ValoreTipoRiga.Length - 2).Replace("''", "'")
                    End If
                    ValoriTipoRiga.Add(ValoreTipoRiga)
                    Segnaposti.Add("?")
                Next
                StringaSql &= " AND TIPORIGA IN (" & String.Join(",", Segnaposti) & ")"
            End If
            ' Holder and causal are written into the SQL as literals after ValidateString, so they
            ' add no parameters; a Nothing holder is treated as an empty string and still filters.
            StringaSql &= "  AND INTESTATARIO='" & Utility.ValidateString(If(Intestatario, ""), TelnoVan.TelnoVan.MatchType.Exact) & "'"

            ' A Nothing, empty or blank causal adds no causal condition.
            If (If(Causale, "")).Trim <> "" Then
                StringaSql &= " AND CAUSALE='" & Utility.ValidateString(If(Causale, ""), TelnoVan.TelnoVan.MatchType.Exact) & "'"
            End If

            ' Rows come grouped by delivery-note key, then by PROMOZIONE and DISTINTABASE
            ' descending, with CHIAVE as the last tie-break.
            StringaSql &= " ORDER BY CHIAVEDDT,PROMOZIONE DESC,DISTINTABASE DESC,CHIAVE"
            Dim Command As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Command = New OdbcCommand(StringaSql, DBdata)
            Else
                Command = New OdbcCommand(StringaSql, DBdata, DBdataTran)
            End If
            ' ODBC parameters are positional: DITTA is the first ? in the SQL, so it must be added
            ' before the TIPORIGA values, which follow in the same order as their placeholders.
            Command.Parameters.AddWithValue("DITTA", Login.Azienda)
            For Each ValoreTipoRiga As String In ValoriTipoRiga
                Command.Parameters.AddWithValue("TIPORIGA", ValoreTipoRiga)
            Next

            Dim Adapter As New OdbcDataAdapter(Command)
            Dim Tabella As New DataTable
            Adapter.Fill(Tabella)
            Dim riga As IEnumerator = Tabella.Rows.GetEnumerator
            ' Stays Nothing when RecuperaNote is False, so rows then carry no note list.
            Dim ArrayNote As ArrayList = Nothing
            While riga.MoveNext
                ' Notes are fetched with one extra query per row, inside the transaction when one
                ' was given.
                If RecuperaNote Then
                    If DBdataTran Is Nothing Then
                        ArrayNote = PrelevaNoteRigaInTransito(DBdata, CInt(riga.Current.Item("CHIAVE")), ModalitaRecuperaNote)
                    Else
                        ArrayNote = PrelevaNoteRigaInTransito(DBdata, DBdataTran, CInt(riga.Current.Item("CHIAVE")), ModalitaRecuperaNote)
                    End If
                End If

                ' The mapped row is added even when mapping returned Nothing, so the list can hold
                ' Nothing entries.
                ArrayRisultato.Add(RiempiStrutturaRigaFatturaVenditaInTransito(riga, ArrayNote))
            End While
            Return ArrayRisultato
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads one staged row by key on its own connection, closed in Finally on every path.
    ''' </summary>
    Public Function RecuperaRigaFatturaVendita_InTransito(ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaFatturaInTransito
        Dim DBaccess As New Odbc.OdbcConnection
        Try
            DBaccess.ConnectionString = Login.DBAziendaString
            DBaccess.Open()
            RecuperaRigaFatturaVendita_InTransito = RecuperaRigaFatturaVendita_InTransito(DBaccess, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)
            DBaccess.Close()
            Exit Function
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            If Not DBaccess.State = ConnectionState.Closed Then DBaccess.Close()
        End Try
    End Function

    Public Function RecuperaRigaFatturaVendita_InTransito(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As RigaFatturaInTransito
        Try
            RecuperaRigaFatturaVendita_InTransito = RecuperaRigaFatturaVendita_InTransito(DBdata, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The key is an Integer, so it is written straight into the SQL; DITTA stays a parameter.
    ''' </summary>
    Public Function RecuperaRigaFatturaVendita_InTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, Optional ByVal RecuperaNote As Boolean = True, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As RigaFatturaInTransito
        Try
            ' Starts as an empty structure, so a key with no matching row returns empty fields
            ' rather than Nothing.
            Dim Risultato As New RigaFatturaInTransito

            Dim StringaSql As String = "SELECT * FROM dt_fatven_tran " & _
             "WHERE DITTA=? " & _
             "AND CHIAVE=" & Chiave
            Dim Command As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Command = New OdbcCommand(StringaSql, DBdata)
            Else
                Command = New OdbcCommand(StringaSql, DBdata, DBdataTran)
            End If
            Command.Parameters.AddWithValue("DITTA", Login.Azienda)
            Dim Adapter As New OdbcDataAdapter(Command)
            Dim Tabella As New DataTable
            Adapter.Fill(Tabella)

            Dim riga As IEnumerator = Tabella.Rows.GetEnumerator
            Dim ArrayNote As ArrayList = Nothing
            ' If several rows matched, the last one read is the one returned.
            While riga.MoveNext
                If RecuperaNote Then
                    ' This call always passes DBdataTran, which may be Nothing when reached
                    ' through the overloads above.
                    ArrayNote = PrelevaNoteRigaInTransito(DBdata, DBdataTran, CInt(riga.Current.Item("CHIAVE")), ModalitaRecuperaNote)
                End If
                Risultato = RiempiStrutturaRigaFatturaVenditaInTransito(riga, ArrayNote)
            End While

            Return Risultato
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads staged rows by a comma list of row keys on its own connection and delegates with no
    ''' transaction.
    ''' </summary>
    Public Function RecuperaRigheFattureVenditaInTransitoDaChiaviRighe(ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Dim DBaccess As New Odbc.OdbcConnection
        Try
            DBaccess.ConnectionString = Login.DBAziendaString
            DBaccess.Open()
            RecuperaRigheFattureVenditaInTransitoDaChiaviRighe = RecuperaRigheFattureVenditaInTransitoDaChiaviRighe(DBaccess, Nothing, ListaChiavi, RecuperaNote, ModalitaRestituzioneNote, FiltroTipoRiga)
            DBaccess.Close()
            Exit Function
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBaccess.State = ConnectionState.Closed Then DBaccess.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same lookup on the caller's connection, delegating with a Nothing transaction.
    ''' </summary>
    Public Function RecuperaRigheFattureVenditaInTransitoDaChiaviRighe(ByRef DBdata As Odbc.OdbcConnection, ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Try
            RecuperaRigheFattureVenditaInTransitoDaChiaviRighe = RecuperaRigheFattureVenditaInTransitoDaChiaviRighe(DBdata, Nothing, ListaChiavi, RecuperaNote, ModalitaRestituzioneNote, FiltroTipoRiga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
