Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Data.Common
Imports System.Data.Odbc
Imports System.Text.RegularExpressions

Partial Public Class FunzioniFattureVendita

    ''' <summary>
    ''' ORDER BY cannot take parameters, so caller text is accepted only as a comma-separated list
    ''' of column names. Dotted names are allowed, and each may be followed by ASC or DESC.
    ''' "CODICEARTICOLO DESC, PREZZO" matches. Text with parentheses, quotes, semicolons or
    ''' operators does not.
    ''' </summary>
    Private Shared ReadOnly EspressioneOrdinamento As New Regex("^\s*[A-Za-z_][A-Za-z0-9_.]*(\s+(ASC|DESC))?\s*(,\s*[A-Za-z_][A-Za-z0-9_.]*(\s+(ASC|DESC))?\s*)*$", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' Turns a comma-separated list into "?" placeholders and appends each value to Valori in
    ''' order. A quoted item becomes a string with doubled quotes undone. Any other item must parse
    ''' as a Long. Example: "'A','B''C',5" adds "A", "B'C" and 5 and returns "?,?,?". Commas always
    ''' split items, even inside quotes. An empty or blank list, or an item like x, throws
    ''' ArgumentException.
    ''' </summary>
    Private Function CostruisciSegnapostiLista(ByVal Lista As String, ByVal Valori As List(Of Object)) As String
        Dim Segnaposti As New List(Of String)
        For Each Elemento As String In Lista.Split(","c)
            Dim Valore As String = Elemento.Trim()
            If Valore.Length >= 2 AndAlso Valore.StartsWith("'") AndAlso Valore.EndsWith("'") Then
                Valori.Add(Valore.Substring(1, Valore.Length - 2).Replace("''", "'"))
            Else
                Dim Numero As Long
                If Not Long.TryParse(Valore, Numero) Then Throw New ArgumentException("Valore di lista non valido: " & Valore)
                Valori.Add(Numero)
            End If
            Segnaposti.Add("?")
        Next
        Return String.Join(",", Segnaposti)
    End Function

    Private Sub AggiungiParametriLista(ByVal DBCommand As OdbcCommand, ByVal Valori As List(Of Object))
        For Indice As Integer = 0 To Valori.Count - 1
            DBCommand.Parameters.AddWithValue("@Lista" & Indice, Valori(Indice))
        Next
    End Sub


    ''' <summary>
    ''' Recupera le righe di una fattura
    ''' </summary>
    ''' <returns>Arrai list delle righe</returns>
    ''' <remarks></remarks>
    Public Function RecuperaRigheFatturaVendita(ByVal ChiaveFattura As Integer, ByVal FiltroProdotto As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "", Optional OrderBy As String = "") As ArrayList
        ' Opens its own connection from the company connection string and always closes it in
        ' Finally. Any failure is logged and returns Nothing. An invoice with no matching rows
        ' returns an empty ArrayList, so callers must check for Nothing.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            Dim Ris As ArrayList = Me.RecuperaRigheFatturaVendita(DBData, ChiaveFattura, FiltroProdotto, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga, OrderBy)
            DBData.Close()
            Return Ris
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera le righe di una fattura
    ''' </summary>
    ''' <param name="DBData">Ricevi in input un database aperto e pronto da utilizzare</param>
    ''' <param name="ChiaveFattura">Chiave della fattura da recuperare</param>
    ''' <returns>Arrai list delle righe</returns>
    ''' <remarks></remarks>
    Public Function RecuperaRigheFatturaVendita(ByRef DBdata As OdbcConnection, ByVal ChiaveFattura As Integer, Optional ByVal FiltroProdotto As String = "", Optional ByVal RecuperaNote As Boolean = True, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional ByVal FiltroTipoRiga As String = "", Optional OrderBy As String = "") As ArrayList

        ' Overload for a caller that already holds an open connection. It runs without a
        ' transaction and leaves the connection open.
        Try

            Return Me.RecuperaRigheFatturaVendita(DBdata, Nothing, ChiaveFattura, FiltroProdotto, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga, OrderBy)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera le righe di una fattura
    ''' </summary>
    ''' <param name="DBData">Ricevi in input un database aperto e pronto da utilizzare</param>
    ''' <param name="ChiaveFattura">Chiave della fattura da recuperare</param>
    ''' <returns>Arrai list delle righe</returns>
    ''' <remarks></remarks>
    Public Function RecuperaRigheFatturaVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, Optional ByVal FiltroProdotto As String = "", Optional ByVal RecuperaNote As Boolean = True, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional ByVal FiltroTipoRiga As String = "", Optional OrderBy As String = "") As ArrayList
        ' Does the actual read. The connection must already be open, and if DBdataTran is given it
        ' must belong to that connection. Errors are logged and return Nothing.
        Try

            Dim Righe As New ArrayList
            Dim objFunzioneCommenti As New FunzioniCommenti(Me.Login)
            Dim ValoriLista As New List(Of Object)

            ' ChiaveFattura is an Integer, so concatenating it can only add digits. Only rows
            ' whose STATO is an empty string qualify. Rows with NULL STATO are left out here,
            ' while the exemption and account queries accept both. No DITTA condition is applied.
            Dim Sql As String = "SELECT * FROM dt_fatven_rows WHERE STATO='' AND CHIAVEFATTURA=" & ChiaveFattura
            If FiltroTipoRiga <> "" Then
                Sql &= " AND TIPORIGA IN (" & CostruisciSegnapostiLista(FiltroTipoRiga, ValoriLista) & ")"
            End If
            If FiltroProdotto <> "" Then
                Sql &= " AND (CODICEARTICOLO LIKE ? OR DESCRIZIONEARTICOLO LIKE ?) "
            End If
            Sql += " ORDER BY "
            ' A Nothing, empty or blank OrderBy falls back to the default order.
            If If(OrderBy, "").Trim() = "" Then
                Sql += "  ORDINAMENTO,PROMOZIONE DESC ,DISTINTABASE DESC "
            Else
                ' A rejected ordering throws here. The Catch below logs it and the caller receives
                ' Nothing.
                If Not EspressioneOrdinamento.IsMatch(OrderBy.Trim()) Then Throw New ArgumentException("Ordinamento non valido: " & OrderBy)
                Sql += If(OrderBy, "").Trim()
            End If

            Dim DBCommand As OdbcCommand = Nothing
            ' When a transaction is open on the connection, ODBC requires every command on it to
            ' carry that transaction, otherwise executing it fails.
            If DBdataTran IsNot Nothing Then
                DBCommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            Else
                DBCommand = New OdbcCommand(Sql, DBdata)
            End If
            ' The TIPORIGA values fill the first markers, so they must be added before the two
            ' LIKE values, whose markers come later in the statement.
            AggiungiParametriLista(DBCommand, ValoriLista)
            If FiltroProdotto <> "" Then
                ' Wrapping in % makes this a substring match on code or description. Any % or _ in
                ' the caller's text still acts as a wildcard.
                DBCommand.Parameters.AddWithValue("@FiltroCodice", "%" & FiltroProdotto & "%")
                DBCommand.Parameters.AddWithValue("@FiltroDescrizione", "%" & FiltroProdotto & "%")
            End If
            Dim DbReader As New OdbcDataAdapter(DBCommand)
            Dim Tabella As New DataTable()
            DbReader.Fill(Tabella)

            Dim Riga As System.Collections.IEnumerator = Tabella.Rows.GetEnumerator()
            ' Stays Nothing when notes are not requested, so every row is filled with Nothing
            ' notes. Otherwise it is replaced for each row.
            Dim Note = CType(Nothing, ArrayList)

            While Riga.MoveNext()
                If RecuperaNote Then
                    ' One extra notes query runs per row, on the same connection and transaction
                    ' as the main read.
                    Note = RecuperaNoteRigaFattura(DBdata, DBdataTran, Riga.Current("CHIAVE"), ModalitaRecuperaNote)
                End If
                Righe.Add(Me.RiempiStrutturaRigaFatturaVendita(Riga, Note))
            End While

            Return Righe
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera e ordina per prodotto, prezzo, iva, sconto le righe di una fattura
    ''' </summary>
    ''' <returns>Arrai list delle righe</returns>
    ''' <remarks></remarks>
    Public Function RecuperaRigheFatturaVenditaOrdinatePerProdottoPrezzoIvaSconto(ByVal ChiaveFattura As Integer, ByVal FiltroProdotto As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            Dim Ris As ArrayList = Me.RecuperaRigheFatturaVenditaOrdinatePerProdottoPrezzoIvaSconto(DBData, ChiaveFattura, FiltroProdotto, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
            DBData.Close()
            Return Ris
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera e ordina per prodotto, prezzo, iva, sconto le righe di una fattura
    ''' </summary>
    ''' <param name="DBData">Ricevi in input un database aperto e pronto da utilizzare</param>
    ''' <param name="ChiaveFattura">Chiave della fattura da recuperare</param>
    ''' <returns>Arrai list delle righe</returns>
    ''' <remarks></remarks>
    Public Function RecuperaRigheFatturaVenditaOrdinatePerProdottoPrezzoIvaSconto(ByRef DBdata As OdbcConnection, ByVal ChiaveFattura As Integer, Optional ByVal FiltroProdotto As String = "", Optional ByVal RecuperaNote As Boolean = True, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional ByVal FiltroTipoRiga As String = "") As ArrayList

        Try

            Return Me.RecuperaRigheFatturaVenditaOrdinatePerProdottoPrezzoIvaSconto(DBdata, Nothing, ChiaveFattura, FiltroProdotto, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera e ordina per prodotto, prezzo, iva, sconto le righe di una fattura
    ''' </summary>
    ''' <param name="DBData">Ricevi in input un database aperto e pronto da utilizzare</param>
    ''' <param name="ChiaveFattura">Chiave della fattura da recuperare</param>
    ''' <returns>Arrai list delle righe</returns>
    ''' <remarks></remarks>
    Public Function RecuperaRigheFatturaVenditaOrdinatePerProdottoPrezzoIvaSconto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, Optional ByVal FiltroProdotto As String = "", Optional ByVal RecuperaNote As Boolean = True, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        ' Same filters as the plain read, but the ordering cannot be chosen by the caller.
        Try

            Dim Righe As New ArrayList
            Dim objFunzioneCommenti As New FunzioniCommenti(Me.Login)
            Dim ValoriLista As New List(Of Object)

            Dim Sql As String = "SELECT * FROM dt_fatven_rows WHERE STATO='' AND CHIAVEFATTURA=" & ChiaveFattura
            If FiltroTipoRiga <> "" Then
                Sql &= " AND TIPORIGA IN (" & CostruisciSegnapostiLista(FiltroTipoRiga, ValoriLista) & ")"
            End If
            If FiltroProdotto <> "" Then
                Sql &= " AND (CODICEARTICOLO LIKE ? OR DESCRIZIONEARTICOLO LIKE ?) "
            End If
            ' Fixed order that keeps lines with the same row type, product, price, VAT code, gift
            ' flag and discounts next to each other. ORDINAMENTO only breaks ties within such a
            ' group.
            Sql += " ORDER BY TIPORIGA,CODICEARTICOLO,PREZZO,CODICEIVA,OMAGGIO,SCONTONC,SCONTO1,SCONTO2,SCONTO3,SCONTO4,SCONTO5,SCONTO6,SCONTO7,SCONTO8,SCONTO9,ORDINAMENTO,PROMOZIONE DESC ,DISTINTABASE DESC "

            Dim DBCommand As OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then
                DBCommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            Else
                DBCommand = New OdbcCommand(Sql, DBdata)
            End If
            AggiungiParametriLista(DBCommand, ValoriLista)
            If FiltroProdotto <> "" Then
                DBCommand.Parameters.AddWithValue("@FiltroCodice", "%" & FiltroProdotto & "%")
                DBCommand.Parameters.AddWithValue("@FiltroDescrizione", "%" & FiltroProdotto & "%")
            End If
            Dim DbReader As New OdbcDataAdapter(DBCommand)
            Dim Tabella As New DataTable()
            DbReader.Fill(Tabella)

            Dim Riga As System.Collections.IEnumerator = Tabella.Rows.GetEnumerator()
            Dim Note = CType(Nothing, ArrayList)

            While Riga.MoveNext()
                If RecuperaNote Then
                    Note = RecuperaNoteRigaFattura(DBdata, DBdataTran, Riga.Current("CHIAVE"), ModalitaRecuperaNote)
                End If
                Righe.Add(Me.RiempiStrutturaRigaFatturaVendita(Riga, Note))
            End While

            Return Righe
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera le righe di una fattura
    ''' </summary>
    ''' <param name="ListaChiavi">Lista chiavi delle righe</param>
    ''' <returns>Arrai list delle righe</returns>
    ''' <remarks></remarks>
    Public Function RecuperaRigheFatturaVenditaDaChiaviRighe(ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            Dim Ris As ArrayList = Me.RecuperaRigheFatturaVenditaDaChiaviRighe(DBData, Nothing, ListaChiavi, RecuperaNote, ModalitaRestituzioneNote, FiltroTipoRiga)
            DBData.Close()
            Return Ris

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera le righe di una fattura
    ''' </summary>
    ''' <param name="DBData">Ricevi in input un database aperto e pronto da utilizzare</param>
    ''' <param name="ListaChiavi">Lista chiavi delle righe</param>
    ''' <returns>Arrai list delle righe</returns>
    ''' <remarks></remarks>
    Public Function RecuperaRigheFatturaVenditaDaChiaviRighe(ByRef DBdata As OdbcConnection, ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList

        Try

            Return Me.RecuperaRigheFatturaVenditaDaChiaviRighe(DBdata, Nothing, ListaChiavi, RecuperaNote, ModalitaRestituzioneNote, FiltroTipoRiga)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera le righe di una fattura
    ''' </summary>
    ''' <param name="DBData">Ricevi in input un database aperto e pronto da utilizzare</param>
    ''' <param name="ListaChiavi">Lista chiavi delle righe</param>
    ''' <returns>Arrai list delle righe</returns>
    ''' <remarks></remarks>
    Public Function RecuperaRigheFatturaVenditaDaChiaviRighe(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Try

            Dim Righe As New ArrayList

            Dim ValoriLista As New List(Of Object)
            ' Filters by the current company and the row keys only. STATO is not checked, so the
            ' keys alone decide which rows come back.
            Dim Sql As String = "SELECT * FROM dt_fatven_rows WHERE DITTA='" & Me.Login.Azienda & "'"
            If FiltroTipoRiga <> "" Then
                Sql &= " AND TIPORIGA IN (" & CostruisciSegnapostiLista(FiltroTipoRiga, ValoriLista) & ")"
            End If
            ' TIPORIGA values and row keys share ValoriLista, with the type values appended first
            ' to match the order of their markers. An empty or Nothing ListaChiavi makes
            ' CostruisciSegnapostiLista throw, so the method logs and returns Nothing rather than
            ' an empty list. Rows come back ordered by CHIAVE, not in the order given in
            ' ListaChiavi.
            Sql &= " AND CHIAVE IN (" & CostruisciSegnapostiLista(If(ListaChiavi, ""), ValoriLista) & ") ORDER BY CHIAVE"

            Dim DBCommand As OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then
                DBCommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            Else
                DBCommand = New OdbcCommand(Sql, DBdata)
            End If
            AggiungiParametriLista(DBCommand, ValoriLista)
            Dim DbReader As New OdbcDataAdapter(DBCommand)
            Dim Tabella As New DataTable()
            DbReader.Fill(Tabella)

            Dim Riga As System.Collections.IEnumerator = Tabella.Rows.GetEnumerator()
            Dim Note = CType(Nothing, ArrayList)
            While Riga.MoveNext
                If RecuperaNote Then
                    Note = RecuperaNoteRigaFattura(DBdata, DBdataTran, Riga.Current("CHIAVE"), ModalitaRestituzioneNote)
                End If
                Righe.Add(Me.RiempiStrutturaRigaFatturaVendita(Riga, Note))
            End While

            Return Righe
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera le righe di una fattura con esenzione iva
    ''' </summary>
    ''' <param name="ChiaveFattura">Chiave della fattura da recuperare</param>
    ''' <param name="CodiceIvaEsenzione">Codice iva per esenzione</param>
    ''' <returns>Arrai list delle righe</returns>
    ''' <remarks></remarks>
    Public Function RecuperaRigheFatturaVenditaConEsenzione(ByVal ChiaveFattura As Integer, ByVal CodiceIvaEsenzione As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            Dim Ris As ArrayList = Me.RecuperaRigheFatturaVenditaConEsenzione(DBData, ChiaveFattura, CodiceIvaEsenzione, RecuperaNote, ModalitaRecuperaNote)
            DBData.Close()
            Return Ris

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera le righe di una fattura con esenzione iva
    ''' </summary>
    ''' <param name="DBdata">Ricevi in input un database aperto e pronto da utilizzare</param>
    ''' <param name="ChiaveFattura">Chiave della fattura da recuperare</param>
    ''' <param name="CodiceIvaEsenzione">Codice iva per esenzione</param>
    ''' <returns>Arrai list delle righe</returns>
    ''' <remarks></remarks>
    Public Function RecuperaRigheFatturaVenditaConEsenzione(ByRef DBdata As OdbcConnection, ByVal ChiaveFattura As Integer, ByVal CodiceIvaEsenzione As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList

        Try

            Return Me.RecuperaRigheFatturaVenditaConEsenzione(DBdata, Nothing, ChiaveFattura, CodiceIvaEsenzione, RecuperaNote, ModalitaRecuperaNote)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera le righe di una fattura con esenzione iva
    ''' </summary>
    ''' <param name="DBdata">Ricevi in input un database aperto e pronto da utilizzare</param>
    ''' <param name="ChiaveFattura">Chiave della fattura da recuperare</param>
    ''' <param name="CodiceIvaEsenzione">Codice iva per esenzione</param>
    ''' <returns>Arrai list delle righe</returns>
    ''' <remarks></remarks>
    Public Function RecuperaRigheFatturaVenditaConEsenzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal CodiceIvaEsenzione As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try

            Dim Righe As New ArrayList
            Dim objFunzioneCommenti As New FunzioniCommenti(Me.Login)

            ' A NULL or empty DITTA or STATO counts here as well as the exact value, unlike the
            ' query by invoice alone.
            Dim Sql As String = "SELECT * FROM dt_fatven_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Me.Login.Azienda & "') AND (STATO IS NULL OR STATO='') AND CHIAVEFATTURA=" & ChiaveFattura
            Sql &= " AND CODICEIVA=?"

            Dim DBCommand As OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then
                DBCommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            Else
                DBCommand = New OdbcCommand(Sql, DBdata)
            End If
            ' Nothing is treated as an empty code, and the code is trimmed before comparison.
            DBCommand.Parameters.AddWithValue("@CodiceIva", If(CodiceIvaEsenzione, "").Trim)
            Dim DbReader As New OdbcDataAdapter(DBCommand)
            Dim Tabella As New DataTable()
            DbReader.Fill(Tabella)

            Dim Riga As System.Collections.IEnumerator = Tabella.Rows.GetEnumerator()
            Dim Note = CType(Nothing, ArrayList)

            While Riga.MoveNext()
                If RecuperaNote Then
                    Note = RecuperaNoteRigaFattura(DBdata, DBdataTran, Riga.Current("CHIAVE"), ModalitaRecuperaNote)
                End If
                Righe.Add(Me.RiempiStrutturaRigaFatturaVendita(Riga, Note))
            End While

            Return Righe
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera le righe di una fattura da conto standard
    ''' </summary>
    ''' <returns>Arrai list delle righe</returns>
    ''' <remarks></remarks>
    Public Function RecuperaRigheFatturaVenditaDaContoStandard(ByVal ChiaveFattura As Integer, ByVal ContoStandard As String) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            Dim Ris As ArrayList = Me.RecuperaRigheFatturaVenditaDaContoStandard(DBData, ChiaveFattura, ContoStandard)
            DBData.Close()
            Return Ris
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera le righe di una fattura da conto standard
    ''' </summary>
    ''' <param name="DBData">Ricevi in input un database aperto e pronto da utilizzare</param>
    ''' <param name="ChiaveFattura">Chiave della fattura da recuperare</param>
    ''' <returns>Array list delle righe</returns>
    ''' <remarks></remarks>
    Public Function RecuperaRigheFatturaVenditaDaContoStandard(ByRef DBData As OdbcConnection, ByVal ChiaveFattura As Integer, ByVal ContoStandard As String) As ArrayList

        Try

            Return Me.RecuperaRigheFatturaVenditaDaContoStandard(DBData, Nothing, ChiaveFattura, ContoStandard)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera le righe di una fattura da conto standard
    ''' </summary>
    ''' <param name="DBData">Ricevi in input un database aperto e pronto da utilizzare</param>
    ''' <param name="ChiaveFattura">Chiave della fattura da recuperare</param>
    ''' <returns>Array list delle righe</returns>
    ''' <remarks></remarks>
    Public Function RecuperaRigheFatturaVenditaDaContoStandard(ByRef DBData As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal ContoStandard As String) As ArrayList
        Try

            Dim Righe As New ArrayList
            Dim Sql As String = "SELECT * FROM dt_fatven_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            Sql &= " AND CHIAVEFATTURA=" & ChiaveFattura
            Sql &= " AND CONTOPRODOTTO='" & Utility.ValidateString(If(ContoStandard, "").Trim(), TelnoVan.TelnoVan.MatchType.NoApex) & "'"

            Dim DBCommand As OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then
                DBCommand = New OdbcCommand(Sql, DBData, DBdataTran)
            Else
                DBCommand = New OdbcCommand(Sql, DBData)
            End If
            Dim DbReader As New OdbcDataAdapter(DBCommand)
            Dim Tabella As New DataTable()
            DbReader.Fill(Tabella)

            Dim Riga As System.Collections.IEnumerator = Tabella.Rows.GetEnumerator()
            Dim Note = CType(Nothing, ArrayList)

            While Riga.MoveNext()
                ' Notes are never loaded for rows selected by account.
                Righe.Add(Me.RiempiStrutturaRigaFatturaVendita(Riga, Nothing))
            End While

            Return Righe
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Verifica se la fattura contiene righe con codici iva del bollo virtuale
    ''' </summary>
    ''' <param name="ChiaveFattura">Chiave della fattura</param>
    ''' <returns>TelnoVan.stResult</returns>
    ''' <remarks></remarks>
    Public Function VerificaPresenzaIvaBolloVirtInFatt(ByVal ChiaveFattura As Integer) As TelnoVan.TelnoVan.stResult
        ' Opens and closes its own connection. Errors are logged and reported as Errore instead of
        ' being thrown.
        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            Dim Risultato As TelnoVan.TelnoVan.stResult = VerificaPresenzaIvaBolloVirtInFatt(DBdata, ChiaveFattura)
            Return Risultato

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Errore
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Verifica se la fattura contiene righe con codici iva del bollo virtuale
    ''' </summary>
    ''' <param name="DBdata">Database in uso</param>
    ''' <param name="ChiaveFattura">Chiave della fattura</param>
    ''' <returns>TelnoVan.stResult</returns>
    ''' <remarks></remarks>
    Public Function VerificaPresenzaIvaBolloVirtInFatt(ByRef DBdata As OdbcConnection, ByVal ChiaveFattura As Integer) As TelnoVan.TelnoVan.stResult

        Try

            ' Runs without a transaction, on a connection the caller keeps open.
            Return Me.VerificaPresenzaIvaBolloVirtInFatt(DBdata, Nothing, ChiaveFattura)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Errore
        End Try
    End Function

    ''' <summary>
    ''' Verifica se la fattura contiene righe con codici iva del bollo virtuale
    ''' </summary>
    ''' <param name="DBdata">Database in uso</param>
    ''' <param name="ChiaveFattura">Chiave della fattura</param>
    ''' <returns>TelnoVan.stResult</returns>
    ''' <remarks></remarks>
    Public Function VerificaPresenzaIvaBolloVirtInFatt(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer) As TelnoVan.TelnoVan.stResult


        Try
            Dim ObjAnagrafiche As New FunzioniAnagrafiche(Me.Login)

            ' Counts rows under the same company and status conditions as the exemption query.
            Dim Sql As String = "SELECT count(*) FROM dt_fatven_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            Sql &= " AND CHIAVEFATTURA=" & ChiaveFattura
            ' The tax codes arrive as one comma-separated string. Swapping each comma for "','"
            ' and wrapping the whole in quotes turns A,B into ('A','B').
            Sql &= " AND CODICEIVA in ('" & ObjAnagrafiche.RecuperaImposteBolloVirtuale(DBdata, DBdataTran).Replace(",", "','") & "')"

            Dim DBCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(Sql, DBdata)
            Else
                DBCommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            ' ExecuteScalar returns an Object, and with Option Strict Off the comparison with 0 is
            ' late-bound. Any matching row gives Trovato, none gives NonTrovato, and any exception
            ' gives Errore, so callers must tell the three apart.
            If DBCommand.ExecuteScalar > 0 Then
                Return TelnoVan.TelnoVan.stResult.Trovato
            Else
                Return TelnoVan.TelnoVan.stResult.NonTrovato
            End If
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Errore
        End Try
    End Function


End Class
