' Reads sale delivery notes (DDT) and their rows from the company database through ODBC and
' returns them as ArrayLists. Most lookups come as three overloads: one opens its own connection
' from Login.DBAziendaString, one takes a connection, and one also takes a transaction and holds
' the query logic. The outer two pass Nothing as the transaction, so they end in the same code.
' Every overload catches exceptions, logs them with Utility.LogRecord and returns Nothing, so
' callers must check for Nothing before using the result. CondizioneInTipoRiga builds the row-type
' IN list shared by two row queries.
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports System.Data.Odbc
Imports PWKernel.FunzioniAnagrafiche

Partial Public Class FunzioniDDTVendita

    'Variabili

#Region " Ddt di Vendita "

    ''' <summary>
    ''' Opens a second, read-only connection used to look up the sale causali, while the key query
    ''' itself runs on DBdata. It passes no transaction. The Finally block closes that second
    ''' connection even when the call fails; DBdata is left as the caller opened it.
    ''' </summary>
    Public Function RecuperaChiaviDDTNonEvaseCompletamenteNiU(ByRef DBdata As OdbcConnection, _
                                                                 ByVal ClieFatt As String, _
                                                                 ByVal FiltroCausali As String, _
                                                                 ByVal ModalitaPagamento As String, _
                                                                 ByVal FatturazioneSingola As BooleanFilter, _
                                                                 Optional ByVal DataDocDa As Integer = 0, _
                                                                 Optional ByVal DataDocA As Integer = 0, _
                                                                 Optional ByVal FiltroIntestatario As String = "", _
                                                                 Optional ByVal FiltroModSped As String = Nothing, _
                                                                 Optional ByVal FiltroModCons As String = Nothing, _
                                                                 Optional ByVal NumeroDDt As String = "", _
                                                                 Optional ByVal DataSpedDa As Integer = 0, Optional ByVal DataSpedA As Integer = 0, Optional ByVal ApplicaFiltroSconto As Boolean = False, _
                                                                 Optional ByVal FiltroScPag As Decimal = 0, _
                                                                 Optional ByVal FiltroBancaApp As String = Nothing, _
                                                                 Optional ByVal FiltroBancaClie As String = Nothing) As ArrayList

        Dim DBdataRead As New OdbcConnection
        Try
            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()
            Dim DBTran As OdbcTransaction = Nothing
            ' DBTran is Nothing here, so the core overload builds its command without a
            ' transaction.
            Return RecuperaChiaviDDTNonEvaseCompletamenteNiU(DBdata, DBTran, DBdataRead, ClieFatt, FiltroCausali, ModalitaPagamento, FatturazioneSingola, DataDocDa, DataDocA, FiltroIntestatario, FiltroModSped, FiltroModCons, NumeroDDt, DataSpedDa, DataSpedA, ApplicaFiltroSconto, FiltroScPag, FiltroBancaApp, FiltroBancaClie)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Closing here also covers the path where Open or the delegated call threw and the
            ' Catch already returned Nothing.
            If DBdataRead.State <> ConnectionState.Closed Then
                DBdataRead.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' For callers that already hold both connections but have no transaction open; it forwards
    ''' Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaChiaviDDTNonEvaseCompletamenteNiU(ByRef DBdata As OdbcConnection, ByRef DBdataRead As OdbcConnection, _
                                                                 ByVal ClieFatt As String, _
                                                                 ByVal FiltroCausali As String, _
                                                                 ByVal ModalitaPagamento As String, _
                                                                 ByVal FatturazioneSingola As BooleanFilter, _
                                                                 Optional ByVal DataDocDa As Integer = 0, _
                                                                 Optional ByVal DataDocA As Integer = 0, _
                                                                 Optional ByVal FiltroIntestatario As String = "", _
                                                                 Optional ByVal FiltroModSped As String = Nothing, _
                                                                 Optional ByVal FiltroModCons As String = Nothing, _
                                                                 Optional ByVal NumeroDDt As String = "", _
                                                                 Optional ByVal DataSpedDa As Integer = 0, Optional ByVal DataSpedA As Integer = 0, Optional ByVal ApplicaFiltroSconto As Boolean = False, _
                                                                 Optional ByVal FiltroScPag As Decimal = 0, _
                                                                 Optional ByVal FiltroBancaApp As String = Nothing, _
                                                                 Optional ByVal FiltroBancaClie As String = Nothing) As ArrayList

        Try
            RecuperaChiaviDDTNonEvaseCompletamenteNiU = RecuperaChiaviDDTNonEvaseCompletamenteNiU(DBdata, Nothing, DBdataRead, ClieFatt, FiltroCausali, ModalitaPagamento, FatturazioneSingola, DataDocDa, DataDocA, FiltroIntestatario, FiltroModSped, FiltroModCons, NumeroDDt, DataSpedDa, DataSpedA, ApplicaFiltroSconto, FiltroScPag, FiltroBancaApp, FiltroBancaClie)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds one SELECT of header keys from a fixed set of conditions plus optional filters, binds
    ''' the collected values by position and returns the CHIAVE column. DBdata runs the main query
    ''' and DBdataRead is used only to fetch the sale causali. On any error, including a bad
    ''' shipping date, the result is Nothing rather than an empty list.
    ''' </summary>
    Public Function RecuperaChiaviDDTNonEvaseCompletamenteNiU(ByRef DBdata As OdbcConnection, _
                                                                 ByRef DBdataTran As OdbcTransaction, _
                                                                 ByRef DBdataRead As OdbcConnection, _
                                                                 ByVal ClieFatt As String, _
                                                                 ByVal FiltroCausali As String, _
                                                                 ByVal ModalitaPagamento As String, _
                                                                 ByVal FatturazioneSingola As BooleanFilter, _
                                                                 Optional ByVal DataDocDa As Integer = 0, _
                                                                 Optional ByVal DataDocA As Integer = 0, _
                                                                 Optional ByVal FiltroIntestatario As String = "", _
                                                                 Optional ByVal FiltroModSped As String = Nothing, _
                                                                 Optional ByVal FiltroModCons As String = Nothing, _
                                                                 Optional ByVal NumeroDDt As String = "", _
                                                                 Optional ByVal DataSpedDa As Integer = 0, Optional ByVal DataSpedA As Integer = 0, Optional ByVal ApplicaFiltroSconto As Boolean = False, _
                                                                 Optional ByVal FiltroScPag As Decimal = 0, _
                                                                 Optional ByVal FiltroBancaApp As String = Nothing, _
                                                                 Optional ByVal FiltroBancaClie As String = Nothing) As ArrayList

        Dim sSQL As String

        Try

            Dim mFunzioniAnagrafiche As New FunzioniAnagrafiche(Me.Login)
            ' The returned value is read as a comma-separated list of sale causali. It is split
            ' below and always restricts the result, even when FiltroCausali is also given.
            Dim lCausale As String = mFunzioniAnagrafiche.RecuperaCausaliVenditaDaTipo(DBdataRead, FunzioniAnagrafiche.TipoCausaleVendita.Vendita)

            Dim Ris As New ArrayList
            ' ODBC binds "?" placeholders by position, so values must be added to this list in the
            ' same order their placeholders are appended to sSQL. Filters written as literals
            ' (dates, discount, fixed flags) add nothing to it.
            Dim Parametri As New List(Of String)

            ' Keeps only headers whose STATO is empty or null and whose DITTA is empty, null or
            ' the current company. It also requires an exact match on the invoicing customer.
            sSQL = "SELECT CHIAVE FROM dt_ddtven_head WHERE (STATO='' OR STATO IS NULL) AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CLIENTEFATTURAZIONE='" & Utility.ValidateString(ClieFatt, MatchType.Contained) & "'"

            ' Only headers whose AVANZAMENTOFATTURAZIONE is 'N' or 'P' are returned; any other
            ' value excludes the note.
            sSQL &= " AND (AVANZAMENTOFATTURAZIONE='N' OR AVANZAMENTOFATTURAZIONE='P')"

            ' The integer 1 is concatenated as text, giving " AND NONFATTFORZATO<>1".
            sSQL &= " AND NONFATTFORZATO<>" & 1

            'Causali
            If FiltroCausali Is Nothing Then FiltroCausali = ""
            ' Each comma-separated causale becomes one placeholder. The values are not trimmed, so
            ' "A, B" binds "A" and " B".
            If FiltroCausali <> "" Then
                Dim SegnapostiCausali As New List(Of String)
                For Each Causale As String In FiltroCausali.Split(","c)
                    SegnapostiCausali.Add("?")
                    Parametri.Add(Causale)
                Next
                ' This IN clause and the sale-causali clause below are ANDed, so the result is
                ' their intersection. Example: FiltroCausali "A,B" with sale causali "B,C" leaves
                ' only B. Parametri is then A,B,B,C, in placeholder order.
                sSQL &= " AND CAUSALE IN (" & String.Join(",", SegnapostiCausali) & ")"
            End If

            'metto and solo se c'è almeno una causale di vendita
            If (lCausale Is Nothing) OrElse lCausale.Trim = "" Then
                ' With no sale causale configured, only headers whose CAUSALE is empty can match.
                sSQL &= " AND CAUSALE=''"
            Else
                Dim SegnapostiVendita As New List(Of String)
                For Each Causale As String In lCausale.Split(","c)
                    SegnapostiVendita.Add("?")
                    Parametri.Add(Causale)
                Next
                ' The placeholders of this list follow those of FiltroCausali in Parametri,
                ' matching their order in the SQL text.
                sSQL &= " AND CAUSALE IN(" & String.Join(",", SegnapostiVendita) & ")" 'serve per non saltare i valori vuoti della causale dei ddt
            End If

            'Progetto 9267
            'Recupera solo le ddt aperte dalla lavorazione
            sSQL &= " AND INUSE=0"

            'Blocca DDT in fatturazione
            If FatturazioneSingola <> -1 Then

                ' The column name is appended alone and completed by one of the two branches
                ' below. When FatturazioneSingola equals -1, no BLKDDTINFAT condition is added at
                ' all.
                sSQL &= " AND BLKDDTINFAT"

                If FatturazioneSingola.ToBoolean Then
                    ' True keeps BLKDDTINFAT values 1 and 2; False keeps only 0.
                    sSQL &= " IN (" & 1 & "," & 2 & ")"
                Else
                    sSQL &= " = " & 0
                End If

            End If


            'Date
            If DataDocDa > 0 Then sSQL &= " AND DATADDT>=" & DataDocDa
            ' Document dates are compared as integers, so the bound must use the same numeric
            ' encoding as DATADDT. A value of zero or below leaves that side of the range open.
            If DataDocA > 0 Then sSQL &= " AND DATADDT<=" & DataDocA

            'Data spedizione
            If DataSpedDa > 0 Then
                ' The integer must read as yyyyMMdd. It is rewritten as a yyyy-MM-dd literal and
                ' compared against the date part of DATAORASPEDIZIONE. A value that does not parse
                ' throws FormatException, which the Catch turns into Nothing.
                sSQL &= " AND CAST(DATAORASPEDIZIONE as DATE)>='" & Date.ParseExact(CStr(DataSpedDa), "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("yyyy-MM-dd") & "'"
            End If
            If DataSpedA > 0 Then
                ' Same conversion as the lower bound; both bounds are inclusive because the time
                ' of day is cast away.
                sSQL &= " AND CAST(DATAORASPEDIZIONE as DATE)<='" & Date.ParseExact(CStr(DataSpedA), "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("yyyy-MM-dd") & "'"
            End If

            'Intestatari
            If FiltroIntestatario <> "" Then
                ' For strings, VB treats Nothing as equal to "", so both Nothing and "" skip this
                ' filter. The same holds for ModalitaPagamento below.
                sSQL &= " AND INTESTATARIO=?"
                Parametri.Add(FiltroIntestatario)
            End If

            'Mod. pagamento
            If ModalitaPagamento <> "" Then
                ' Must stay after the intestatario parameter so that bound values keep the order
                ' of their placeholders.
                sSQL &= " AND MODALITAPAGAMENTO=?"
                Parametri.Add(ModalitaPagamento)
            End If

            'Mod. spedizione
            If FiltroModSped IsNot Nothing Then
                ' This one tests IsNot Nothing, so "" is a real filter that matches an empty
                ' MODALITASPEDIZIONE. Only Nothing skips it; the consegna and bank filters below
                ' behave the same way.
                sSQL &= " AND MODALITASPEDIZIONE=?"
                Parametri.Add(FiltroModSped)
            End If

            'Mod. consegna
            If FiltroModCons IsNot Nothing Then
                sSQL &= " AND MODALITACONSEGNA=?"
                Parametri.Add(FiltroModCons)
            End If

            'sconto effetti
            If ApplicaFiltroSconto Then sSQL &= " AND SCONTOPAGAMENTO=" & CDec(Math.Round(FiltroScPag, 6)).ToString.Replace(",", ".") '(Progetto_3627) 06/06/2016
            'banche
            If FiltroBancaApp IsNot Nothing Then
                ' The discount line just above is inlined. It is rounded to 6 decimals, and any
                ' comma from the current culture's decimal separator is replaced with a dot so the
                ' SQL literal parses.
                sSQL &= " AND BANCAAPPOGGIO=?"
                Parametri.Add(FiltroBancaApp)
            End If
            If FiltroBancaClie IsNot Nothing Then
                sSQL &= " AND BANCACLIENTE=?"
                Parametri.Add(FiltroBancaClie)
            End If

            ' A NumeroDDt that is Nothing, empty or only whitespace adds no condition.
            If (NumeroDDt Is Nothing) OrElse (NumeroDDt.Trim = "") Then
                'non aggiungo nulla
            Else
                sSQL &= " AND NUMERODDT=?"
                Parametri.Add(NumeroDDt)
            End If

            Dim Cmd As OdbcCommand = Nothing
            ' A command on a connection with a pending transaction must carry that transaction, so
            ' the transaction is attached whenever one is supplied.
            If DBdataTran Is Nothing Then
                Cmd = New OdbcCommand(sSQL, DBdata)
            Else
                Cmd = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If

            For Each Parametro As String In Parametri
                ' The name "?" is not used for matching; ODBC binds each value to the next
                ' placeholder in the text.
                Cmd.Parameters.AddWithValue("?", Parametro)
            Next

            Dim Dad As New OdbcDataAdapter(Cmd)

            Dim Dt As New DataTable
            Dad.Fill(Dt)

            ' Adds each CHIAVE as the DataTable holds it, in the order the database returns it,
            ' since no ORDER BY is set. No match yields an empty list.
            For Each myRow In Dt.Rows
                Ris.Add(myRow("CHIAVE"))
            Next

            RecuperaChiaviDDTNonEvaseCompletamenteNiU = Ris


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens a dedicated connection, delegates, and closes it before returning. The Finally check
    ''' closes it again only when an exception left it open.
    ''' </summary>
    Public Function RecuperaRigheDDTVendita(ByVal ChiaveDDT As Integer, ByVal FiltroProdotto As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, _
                                    Optional ByVal FiltroTipoRiga As String = "", Optional ByVal DataConsegna As Integer = 0, Optional ByVal NumeroOrdine As String = "") As ArrayList

        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim RisDelega As ArrayList = RecuperaRigheDDTVendita(DBdata, ChiaveDDT, FiltroProdotto, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga, DataConsegna, NumeroOrdine)
            DBdata.Close()
            Return RisDelega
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
    ''' Connection-only entry point. The optional defaults mean no product filter, no notes and Html
    ''' note mode unless given.
    ''' </summary>
    Public Function RecuperaRigheDDTVendita(ByRef DBdata As OdbcConnection, ByVal ChiaveDDT As Integer, Optional ByVal FiltroProdotto As String = "", Optional ByVal RecuperaNote As Boolean = False, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, _
                                            Optional ByVal FiltroTipoRiga As String = "", Optional ByVal DataConsegna As Integer = 0, Optional ByVal NumeroOrdine As String = "") As ArrayList

        Try
            RecuperaRigheDDTVendita = RecuperaRigheDDTVendita(DBdata, Nothing, ChiaveDDT, FiltroProdotto, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga, DataConsegna, NumeroOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Returns the live rows of one DDT, optionally narrowed by row type, product text, requested
    ''' delivery date and customer order number. Each row becomes a structure from
    ''' RiempiStrutturaRigaDDTVendita, with its notes attached when RecuperaNote is set.
    ''' </summary>
    Public Function RecuperaRigheDDTVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDT As Integer, Optional ByVal FiltroProdotto As String = "", Optional ByVal RecuperaNote As Boolean = False, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, _
                                            Optional ByVal FiltroTipoRiga As String = "", Optional ByVal DataConsegna As Integer = 0, Optional ByVal NumeroOrdine As String = "") As ArrayList

        Dim sSQL As String

        Try
            Dim Ris As New ArrayList

            'Funzioni commenti
            Dim FunzioniCommenti As New FunzioniCommenti(Login)

            ' Same state and company conditions as the headers, applied to the rows of the DDT
            ' with key ChiaveDDT.
            sSQL = "SELECT * FROM dt_ddtven_rows WHERE (STATO='' OR STATO IS NULL) AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CHIAVEDDT=" & ChiaveDDT

            'tipo riga
            Dim ParametriTipoRiga As New List(Of String)
            ' CondizioneInTipoRiga writes numbers inline and fills ParametriTipoRiga for quoted
            ' values. It throws on any other element, which the Catch turns into Nothing.
            If FiltroTipoRiga <> "" Then sSQL &= " AND TIPORIGA IN (" & CondizioneInTipoRiga(FiltroTipoRiga, ParametriTipoRiga) & ")"

            'Prodotto
            'Sia sul codice che sulla descrizione
            If FiltroProdotto <> "" Then sSQL &= " AND (CODICEARTICOLO LIKE '%" & Utility.ValidateString(FiltroProdotto, MatchType.Contained) & "%' " & _
                                                    "OR DESCRIZIONEARTICOLO LIKE '%" & Utility.ValidateString(FiltroProdotto, MatchType.Contained) & "%') "

            'data consegna
            If DataConsegna > 0 Then sSQL &= " AND DATACONSEGNARICHIESTA<=" & DataConsegna
            'Numero ordine cliente
            If (NumeroOrdine Is Nothing) OrElse (NumeroOrdine.Trim = "") Then
                'non aggiungo nulla
            Else
                ' Keeps rows whose order key belongs to a live order header of the same company
                ' whose NUMEROORDINE contains the given text. Rows with no matching order are
                ' dropped.
                sSQL &= " AND CHIAVEORDINE IN ( SELECT CHIAVE FROM dt_ordven_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO='' OR STATO IS NULL) " & _
                        "AND NUMEROORDINE LIKE '%" & Utility.ValidateString(NumeroOrdine, MatchType.Contained) & "%')"
            End If

            ' Rows come back by ORDINAMENTO, and rows with equal ORDINAMENTO are ordered by
            ' PROMOZIONE, then DISTINTABASE, both highest first.
            sSQL &= " ORDER BY ORDINAMENTO,PROMOZIONE DESC ,DISTINTABASE DESC "

            Dim Cmd As OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then
                Cmd = New OdbcCommand(sSQL, DBdata, DBdataTran)
            Else
                Cmd = New OdbcCommand(sSQL, DBdata)
            End If
            ' The row-type values are the only "?" placeholders in this query, so binding this
            ' list alone keeps the positions aligned.
            For Each Parametro As String In ParametriTipoRiga
                Cmd.Parameters.AddWithValue("?", Parametro)
            Next
            Dim Dad As New OdbcDataAdapter(Cmd)

            Dim Dt As New DataTable
            Dad.Fill(Dt)

            For Each myRow In Dt.Rows

                Dim Note As ArrayList = Nothing
                If RecuperaNote Then
                    ' Notes are read row by row with one extra call per row, on the same
                    ' connection and transaction as the row query. When RecuperaNote is False,
                    ' Note stays Nothing.
                    Note = RecuperaNoteRigaDDT(DBdata, DBdataTran, myRow("CHIAVE"), ModalitaRecuperaNote)
                End If
                Ris.Add(RiempiStrutturaRigaDDTVendita(myRow, Note))

            Next

            RecuperaRigheDDTVendita = Ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection and delegates, closing it as the other self-contained wrappers do.
    ''' </summary>
    Public Function RecuperaRigheDDTVenditaDaOrdineProdotto(ByVal ChiaveDDT As Integer, ByVal ChiaveOrdine As Integer, ByVal FiltroProdotto As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList

        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim RisProdRiga As ArrayList = RecuperaRigheDDTVenditaDaOrdineProdotto(DBdata, ChiaveDDT, ChiaveOrdine, FiltroProdotto, RecuperaNote, ModalitaRecuperaNote)
            DBdata.Close()
            Return RisProdRiga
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
    ''' Connection-only entry point; it forwards Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaRigheDDTVenditaDaOrdineProdotto(ByRef DBdata As OdbcConnection, ByVal ChiaveDDT As Integer, ByVal ChiaveOrdine As Integer, ByVal FiltroProdotto As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList

        Try
            RecuperaRigheDDTVenditaDaOrdineProdotto = RecuperaRigheDDTVenditaDaOrdineProdotto(DBdata, Nothing, ChiaveDDT, ChiaveOrdine, FiltroProdotto, RecuperaNote, ModalitaRecuperaNote)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the rows of one DDT that come from one customer order and one product. Unlike the
    ''' other row queries, the product filter here is always applied and compares the code exactly
    ''' instead of using LIKE.
    ''' </summary>
    Public Function RecuperaRigheDDTVenditaDaOrdineProdotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDT As Integer, ByVal ChiaveOrdine As Integer, ByVal FiltroProdotto As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList

        Dim sSQL As String

        Try
            Dim Ris As New ArrayList

            'Funzioni commenti
            Dim FunzioniCommenti As New FunzioniCommenti(Login)

            sSQL = "SELECT * FROM dt_ddtven_rows WHERE (STATO='' OR STATO IS NULL) AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            sSQL &= " AND CHIAVEDDT=" & ChiaveDDT
            ' Both keys are required together, so a row from another order in the same DDT is
            ' excluded.
            sSQL &= " AND CHIAVEORDINE=" & ChiaveOrdine
            'Prodotto
            sSQL &= " AND CODICEARTICOLO = '" & Utility.ValidateString(FiltroProdotto, MatchType.Contained) & "'"

            sSQL &= " ORDER BY ORDINAMENTO,PROMOZIONE DESC ,DISTINTABASE DESC "

            Dim Cmd As OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then
                Cmd = New OdbcCommand(sSQL, DBdata, DBdataTran)
            Else
                Cmd = New OdbcCommand(sSQL, DBdata)
            End If

            ' No parameters are bound, because every value in this query is written into the SQL
            ' text.
            Dim Dad As New OdbcDataAdapter(Cmd)

            Dim Dt As New DataTable
            Dad.Fill(Dt)

            For Each myRow In Dt.Rows

                Dim Note As ArrayList = Nothing
                If RecuperaNote Then
                    ' Notes come from the same connection and transaction, so rows and notes are
                    ' read together when a transaction is open.
                    Note = RecuperaNoteRigaDDT(DBdata, DBdataTran, myRow("CHIAVE"), ModalitaRecuperaNote)
                End If
                Ris.Add(RiempiStrutturaRigaDDTVendita(myRow, Note))

            Next

            RecuperaRigheDDTVenditaDaOrdineProdotto = Ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Recupera le righe di DDT da una chiave ordine
    ''' </summary>
    Public Function RecuperaRigheDDTVenditaDaChiaveOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As ArrayList

        Try
            ' Uses no product filter, no notes and Html mode, and no row-type or delivery-date
            ' filter.
            RecuperaRigheDDTVenditaDaChiaveOrdine = RecuperaRigheDDTVenditaDaChiaveOrdine(DBdata, DBdataTran, ChiaveOrdine, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Recupera le righe di DDT da una chiave ordine
    ''' </summary>
    Public Function RecuperaRigheDDTVenditaDaChiaveOrdine(ByVal ChiaveOrdine As Integer, ByVal FiltroProdotto As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, _
                                                          Optional ByVal FiltroTipoRiga As String = "", Optional ByVal DataConsegna As Integer = 0) As ArrayList

        ' Opens a dedicated connection for a lookup by order key, and closes it on both the normal
        ' and the failing path.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim RisProdRiga As ArrayList = RecuperaRigheDDTVenditaDaChiaveOrdine(DBdata, ChiaveOrdine, FiltroProdotto, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga, DataConsegna)
            DBdata.Close()
            Return RisProdRiga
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
    ''' Recupera le righe di DDT da una chiave ordine
    ''' </summary>
    Public Function RecuperaRigheDDTVenditaDaChiaveOrdine(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdine As Integer, ByVal FiltroProdotto As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, _
                                                          Optional ByVal FiltroTipoRiga As String = "", Optional ByVal DataConsegna As Integer = 0) As ArrayList

        ' Connection-only entry point; it forwards Nothing as the transaction.
        Try
            RecuperaRigheDDTVenditaDaChiaveOrdine = RecuperaRigheDDTVenditaDaChiaveOrdine(DBdata, Nothing, ChiaveOrdine, FiltroProdotto, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga, DataConsegna)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Recupera le righe di DDT da una chiave ordine
    ''' </summary>
    Public Function RecuperaRigheDDTVenditaDaChiaveOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal FiltroProdotto As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, _
                                                          Optional ByVal FiltroTipoRiga As String = "", Optional ByVal DataConsegna As Integer = 0) As ArrayList

        ' Same filters as the single-DDT row query, but keyed on the customer order. Rows from
        ' every DDT that carries ChiaveOrdine are returned together in one list.
        Dim sSQL As String

        Try
            Dim Ris As New ArrayList

            'Funzioni commenti
            Dim FunzioniCommenti As New FunzioniCommenti(Login)

            ' No DDT key is used, so the rows of several DDTs can appear together, sorted only by
            ' the ORDER BY below.
            sSQL = "SELECT * FROM dt_ddtven_rows WHERE (STATO='' OR STATO IS NULL) AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')" & _
                   " AND CHIAVEORDINE=" & ChiaveOrdine

            'tipo riga
            Dim ParametriTipoRiga As New List(Of String)
            ' Throws through CondizioneInTipoRiga on a malformed element, which ends in Nothing.
            If FiltroTipoRiga <> "" Then sSQL &= " AND TIPORIGA IN (" & CondizioneInTipoRiga(FiltroTipoRiga, ParametriTipoRiga) & ")"

            'Prodotto
            'Sia sul codice che sulla descrizione
            If FiltroProdotto <> "" Then sSQL &= " AND (CODICEARTICOLO LIKE '%" & Utility.ValidateString(FiltroProdotto, MatchType.Contained) & "%' " & _
                                                    "OR DESCRIZIONEARTICOLO LIKE '%" & Utility.ValidateString(FiltroProdotto, MatchType.Contained) & "%') "

            'data consegna
            If DataConsegna > 0 Then sSQL &= " AND DATACONSEGNARICHIESTA<=" & DataConsegna

            ' Ordering ignores CHIAVEDDT, so rows of different DDTs with equal ORDINAMENTO can
            ' come back interleaved.
            sSQL &= " ORDER BY ORDINAMENTO,PROMOZIONE DESC ,DISTINTABASE DESC "

            Dim Cmd As OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then
                Cmd = New OdbcCommand(sSQL, DBdata, DBdataTran)
            Else
                Cmd = New OdbcCommand(sSQL, DBdata)
            End If
            For Each Parametro As String In ParametriTipoRiga
                Cmd.Parameters.AddWithValue("?", Parametro)
            Next
            Dim Dad As New OdbcDataAdapter(Cmd)

            Dim Dt As New DataTable
            Dad.Fill(Dt)

            For Each myRow In Dt.Rows

                Dim Note As ArrayList = Nothing
                If RecuperaNote Then
                    ' When RecuperaNote is set, each row adds one more call that reads its notes.
                    Note = RecuperaNoteRigaDDT(DBdata, DBdataTran, myRow("CHIAVE"), ModalitaRecuperaNote)
                End If
                Ris.Add(RiempiStrutturaRigaDDTVendita(myRow, Note))

            Next

            RecuperaRigheDDTVenditaDaChiaveOrdine = Ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' recupera le righe di una ddt di una o più righe (in base alla stringa passata)
    ''' </summary>
    Public Function RecuperaRigheDDTVenditaDaChiaviRighe(ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList

        ' Opens its own connection and passes an explicit Nothing transaction to the overload that
        ' takes ListaChiavi.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim RisRighe As ArrayList
            Dim DBTran As OdbcTransaction = Nothing
            RisRighe = RecuperaRigheDDTVenditaDaChiaviRighe(DBdata, DBTran, ListaChiavi, RecuperaNote, ModalitaRestituzioneNote, FiltroTipoRiga)
            DBdata.Close()
            Return RisRighe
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
    ''' recupera le righe di una ddt di una o più righe (in base alla stringa passata)
    ''' </summary>
    Public Function RecuperaRigheDDTVenditaDaChiaviRighe(ByRef DBdata As OdbcConnection, ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList

        Try
            ' Connection-only entry point for a list of row keys; it forwards Nothing as the
            ' transaction.
            RecuperaRigheDDTVenditaDaChiaviRighe = RecuperaRigheDDTVenditaDaChiaviRighe(DBdata, Nothing, ListaChiavi, RecuperaNote, ModalitaRestituzioneNote, FiltroTipoRiga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Turns a comma-separated row-type list into the body of an IN clause. Integers with an
    ''' optional sign are written inline in invariant form. Values in single quotes become "?"
    ''' placeholders, and their unquoted text is appended to Parametri, with doubled quotes made
    ''' single. Example: "1, -2, 'A', 'O''K'" gives "1,-2,?,?" and adds A and O'K.
    ''' </summary>
    Private Function CondizioneInTipoRiga(ByVal FiltroTipoRiga As String, ByVal Parametri As List(Of String)) As String
        Dim Segnaposti As New List(Of String)
        ' Splitting happens before quotes are examined, so a quoted value holding a comma is cut
        ' in two pieces that fail both checks and throw.
        For Each Elemento As String In FiltroTipoRiga.Split(","c)
            Dim Valore As String = Elemento.Trim
            Dim Numero As Long
            If Long.TryParse(Valore, Globalization.NumberStyles.AllowLeadingSign, Globalization.CultureInfo.InvariantCulture, Numero) Then
                Segnaposti.Add(Numero.ToString(Globalization.CultureInfo.InvariantCulture))
            ElseIf Valore.Length >= 2 AndAlso Valore.StartsWith("'") AndAlso Valore.EndsWith("'") Then
                Segnaposti.Add("?")
                Parametri.Add(Valore.Substring(1, Valore.Length - 2).Replace("''", "'"))
            Else
                ' An element such as "" (from ",,") or an unquoted word matches neither form and
                ' stops the whole query.
                Throw New ArgumentException("FiltroTipoRiga")
            End If
        Next
        ' Returns the placeholders and numbers joined by commas. Parametri was already filled in
        ' the same order, matching the "?" positions.
        Return String.Join(",", Segnaposti)
    End Function

#End Region

End Class
