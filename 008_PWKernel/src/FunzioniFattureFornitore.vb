' Reads supplier invoice data through ODBC: deposit invoices not yet reversed, the invoices that
' reverse a given deposit, the deposit invoices tied to an order, invoice rows with optional
' filters, rows with a given VAT code, row notes and linked delivery notes. Most operations come
' as a set of overloads: one opens and closes its own connection from Login, one takes an open
' connection, and one also takes a transaction that may be Nothing, with the simpler forms
' delegating to the fuller ones. Every public method catches exceptions, passes them to
' Utility.LogRecord with Login.Utente and returns Nothing. Callers must therefore tell Nothing
' (failure) apart from an empty list (no match).
Imports System.Data.Odbc
Partial Public Class FunzioniFattureFornitore
    ''' <summary>
    ''' Session data set once by the constructor: DBAziendaString or DBString opens connections,
    ''' Azienda filters the DITTA column, and Utente accompanies every logged exception.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Built from the same Login in the constructor; supplies ValidateString for text pasted into
    ''' SQL and LogRecord for the Catch blocks.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    '**********************************************************
    'Costruttore 
    '**********************************************************
    Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        ' Login must be assigned before Utility is built, since the TelnoVan instance is
        ' constructed from it.
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub
    '**********************************************************
    'Funzione che restituisce un array list con le chiavi delle fatture d'acconto non stornate
    'per un certo elemento
    '**********************************************************
    Public Function RecuperaChiaviFattureAccontoNonStornate(ByVal TipoElemento As String, ByVal CodiceElemento As String) As ArrayList
        ' The connection is created outside the Try so that Finally can still close it when Open
        ' or the query throws; the State check there avoids a second Close after the normal path.
        Dim MyCn As New OdbcConnection
        Try
            MyCn.ConnectionString = Login.DBAziendaString
            MyCn.Open()
            ' If the overload below fails, it has already logged the error and returned Nothing,
            ' and that Nothing is passed through unchanged.
            Dim Risultato As ArrayList = RecuperaChiaviFattureAccontoNonStornate(MyCn, TipoElemento, CodiceElemento)
            MyCn.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If MyCn.State <> Data.ConnectionState.Closed Then MyCn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses a connection the caller has opened and keeps open; no transaction is attached to the
    ''' command here.
    ''' </summary>
    Public Function RecuperaChiaviFattureAccontoNonStornate(ByRef DBdata As OdbcConnection, ByVal TipoElemento As String, ByVal CodiceElemento As String) As ArrayList
        Try
            Dim ListaFatture As New ArrayList
            ' Selects deposit invoices (TIPOFATTURA 'A') for one element whose ACCONTOSTORNATO is
            ' 'N' or 'P'; any other value of that column excludes the invoice.
            Dim Stringa As String = "SELECT CHIAVE FROM dt_fatfor_head WHERE TIPOFATTURA='A'"
            ' A Nothing TipoElemento becomes an empty string before validation, while
            ' CodiceElemento is passed to ValidateString as given.
            Stringa &= " AND TIPOELEMENTO='" & Utility.ValidateString(If(TipoElemento, ""), TelnoVan.TelnoVan.MatchType.Stringa) & "'"
            Stringa &= " AND CODICEELEMENTO='" & Utility.ValidateString(CodiceElemento, TelnoVan.TelnoVan.MatchType.Stringa) & "'"
            Stringa &= " AND (ACCONTOSTORNATO='N' OR ACCONTOSTORNATO='P')"

            Dim da As New OdbcDataAdapter(Stringa, DBdata)
            Dim dt As New DataTable
            da.Fill(dt)
            ' Keys are added as the raw column values returned by the driver, with no conversion;
            ' zero matches give an empty list, not Nothing.
            For Each Riga In dt.Rows
                ListaFatture.Add(Riga("CHIAVE"))
            Next
            Return ListaFatture
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    '**********************************************************
    'Funzione che restituisce un array list con tutte le fatture 
    'fornitore che stornano la fattura d'acconto passata come parametro
    '**********************************************************
    Public Function RecuperaFattureCheStornanoFatturaAcconto(ByVal ChiaveFatturaAcconto As Integer) As ArrayList
        Dim MyCn As New OdbcConnection
        Try
            MyCn.ConnectionString = Login.DBAziendaString
            MyCn.Open()
            Dim Tran As OdbcTransaction = Nothing
            ' Tran stays Nothing, so the transaction-aware overload builds its command without a
            ' transaction.
            Dim Risultato As ArrayList = RecuperaFattureCheStornanoFatturaAcconto(MyCn, Tran, ChiaveFatturaAcconto)
            MyCn.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If MyCn.State <> Data.ConnectionState.Closed Then MyCn.Close()
        End Try
    End Function
    Public Function RecuperaFattureCheStornanoFatturaAcconto(ByRef DBdata As OdbcConnection, ByVal ChiaveFatturaAcconto As Integer) As ArrayList
        Try
            ' Same as the three-argument overload with no transaction.
            Return RecuperaFattureCheStornanoFatturaAcconto(DBdata, Nothing, ChiaveFatturaAcconto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaFattureCheStornanoFatturaAcconto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFatturaAcconto As Integer) As ArrayList
        Try
            Dim ListaFatture As New ArrayList
            ' Rows count when DITTA is missing, empty or equal to Login.Azienda, and STATO is
            ' missing or empty; ChiaveFatturaAcconto is an Integer, so appending it adds only
            ' digits and an optional minus sign.
            Dim Stringa As String = "SELECT CHIAVEFATTURA FROM dt_fatfor_racst WHERE (DITTA IS NULL OR DITTA = '' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            Stringa &= " AND CHIAVEFATTURAACCONTO=" & ChiaveFatturaAcconto

            Dim cmd As OdbcCommand = Nothing
            ' The transaction is attached only when one is given, so the query runs inside the
            ' caller's transaction when there is one.
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(Stringa, DBdata)
            Else
                cmd = New OdbcCommand(Stringa, DBdata, DBdataTran)
            End If
            Dim da As New OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            For Each Riga In dt.Rows
                ' Each reversing row costs one more query, because every CHIAVEFATTURA header is
                ' read separately on the same connection and transaction; there is no ORDER BY, so
                ' the list follows whatever order the database returns.
                ListaFatture.Add(RecuperaTestataFatturaFornitore(DBdata, DBdataTran, Riga("CHIAVEFATTURA")))
            Next
            Return ListaFatture
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    '**********************************************************
    'Funzione che restituisce un array list con tutte le fatture 
    'fornitore di tipo acconto associate alle righe dell'ordine
    'passati come parametro
    '**********************************************************
    Public Function RecuperaFattureAccontoDaChiaveOrdine(ByVal ChiaveOrdine As Integer) As ArrayList
        Dim MyCn As New OdbcConnection
        Try
            MyCn.ConnectionString = Login.DBAziendaString
            MyCn.Open()
            ' Passes 0 as TipoOrdine, the enum value whose underlying number is zero.
            Dim Risultato As ArrayList = RecuperaFattureAccontoDaChiaveOrdine(MyCn, ChiaveOrdine, 0)
            MyCn.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If MyCn.State <> Data.ConnectionState.Closed Then MyCn.Close()
        End Try
    End Function
    Public Function RecuperaFattureAccontoDaChiaveOrdine(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdine As Integer, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine) As ArrayList
        Try
            Return RecuperaFattureAccontoDaChiaveOrdine(DBdata, Nothing, ChiaveOrdine, TipoOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaFattureAccontoDaChiaveOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine) As ArrayList
        Try
            Dim ListaFatture As New ArrayList
            Dim Fatture As New ArrayList
            ' Rows come from RecuperaRigheFatturaAccontoDaChiaveOrdine with the order key, notes
            ' off and TipoOrdine, and headers later come from the single-key
            ' RecuperaTestataFatturaFornitore; neither call receives DBdata or DBdataTran.
            Dim RigheDiFattura As ArrayList = RecuperaRigheFatturaAccontoDaChiaveOrdine(ChiaveOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, TipoOrdine)

            'estrapola le fatture di acconto
            For Each Riga In RigheDiFattura
                Dim Struttura As RigaFatturaAcconto = Riga
                ' Several rows can belong to the same deposit invoice, so each key is kept once in
                ' first-seen order; rows of invoices 7, 7 and 9 give the keys 7 and 9, and two
                ' headers are read.
                If Fatture.Contains(Struttura.ChiaveFattura) = False Then
                    Fatture.Add(Struttura.ChiaveFattura)
                End If
            Next

            'estrapola le testate delle fatture
            For Each Chiave As Integer In Fatture
                ListaFatture.Add(RecuperaTestataFatturaFornitore(Chiave))
            Next
            Return ListaFatture
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    '******************************************************
    'Funzione che restituisce un arraylist contenente tutte le righe 
    'della fatture fornitore specificata.
    'I parametri sono:
    '   l'id della fattura
    '   il prodotto (se possibile) ordina le righe per prodotto prezzo ed iva
    '******************************************************
    Public Function RecuperaRigheFatturaFornitoreOrdinatePerProdottoPrezzoIva(ByVal ChiaveFattura As Integer, ByVal FiltroProdotto As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Dim MyCn As New OdbcConnection
        Try
            MyCn.ConnectionString = Login.DBAziendaString
            MyCn.Open()
            Dim Risultato As ArrayList = RecuperaRigheFatturaFornitoreOrdinatePerProdottoPrezzoIva(MyCn, ChiaveFattura, FiltroProdotto, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
            MyCn.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If MyCn.State <> Data.ConnectionState.Closed Then MyCn.Close()
        End Try
    End Function
    Public Function RecuperaRigheFatturaFornitoreOrdinatePerProdottoPrezzoIva(ByRef DBdata As OdbcConnection, ByVal ChiaveFattura As Integer, ByVal FiltroProdotto As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Try
            ' Same as the fuller overload with no transaction.
            Return RecuperaRigheFatturaFornitoreOrdinatePerProdottoPrezzoIva(DBdata, Nothing, ChiaveFattura, FiltroProdotto, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaRigheFatturaFornitoreOrdinatePerProdottoPrezzoIva(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal FiltroProdotto As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Try
            Dim ListaRighe As New ArrayList
            Dim Note As New FunzioniCommenti(Login)
            ' Only rows whose STATO is exactly '' are read, so a NULL STATO does not match here,
            ' and this view is not filtered by DITTA.
            Dim Stringa As String = "SELECT * FROM vl_fatddtfor WHERE STATO='' AND CHIAVEFATTURA=" & ChiaveFattura
            Dim ValoriTipoRiga As ArrayList = Nothing
            ' A blank or Nothing FiltroTipoRiga adds no type filter. Otherwise the comma list is
            ' split into values and one ? placeholder is written per value: "'A','B',3" gives "A",
            ' "B" and 3D, and the clause AND TIPORIGA IN (?,?,?). A malformed list throws
            ' ArgumentException, which the Catch below logs before returning Nothing.
            If (FiltroTipoRiga Is Nothing OrElse FiltroTipoRiga.Trim = "") = False Then
                ValoriTipoRiga = ScomponiListaValoriSql(FiltroTipoRiga)
                Dim Segnaposti As String = ""
                For Indice As Integer = 0 To ValoriTipoRiga.Count - 1
                    If Indice > 0 Then Segnaposti &= ","
                    Segnaposti &= "?"
                Next
                Stringa &= " AND TIPORIGA IN (" & Segnaposti & ")"
            End If
            ' The product text may appear anywhere in either the article code or the description;
            ' a blank or Nothing filter adds no condition.
            If (FiltroProdotto Is Nothing OrElse FiltroProdotto.Trim = "") = False Then
                Stringa &= " AND (CODICEARTICOLO LIKE '%" & Utility.ValidateString(FiltroProdotto, TelnoVan.TelnoVan.MatchType.Stringa) & "%' OR DESCRIZIONEARTICOLO LIKE '%" & Utility.ValidateString(FiltroProdotto, TelnoVan.TelnoVan.MatchType.Stringa) & "%') "
            End If
            ' Rows are grouped first by delivery note date and key, and only within each DDT by
            ' row type, product, price, VAT code and job code.
            Stringa &= " ORDER BY DATADDT,CHIAVEDDT,TIPORIGA,PRODOTTO,PREZZO,CODICEIVA,CODICECOMMESSA "
            Dim cmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing = False Then
                cmd = New OdbcCommand(Stringa, DBdata, DBdataTran)
            Else
                cmd = New OdbcCommand(Stringa, DBdata)
            End If
            ' ODBC placeholders are positional, so these names are only labels; values must be
            ' added in the same order as the ? marks written above, and no other parameter is
            ' added to this command.
            If ValoriTipoRiga IsNot Nothing Then
                For Indice As Integer = 0 To ValoriTipoRiga.Count - 1
                    cmd.Parameters.AddWithValue("@TIPORIGA" & Indice, ValoriTipoRiga(Indice))
                Next
            End If
            Dim da As New OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            For Each Riga In dt.Rows
                Dim Dati As ArrayList = Nothing
                ' Notes cost one extra query per row and are read only on request; otherwise
                ' Nothing is handed to RiempiStrutturaRigaFattura.
                If RecuperaNote = True Then
                    Dati = RecuperaNoteRigaFattura(DBdata, DBdataTran, Riga("CHIAVE"), ModalitaRecuperaNote)
                End If
                ListaRighe.Add(RiempiStrutturaRigaFattura(Riga, Dati))
            Next
            Return ListaRighe
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    '**********************************************************
    'Funzione che restituisce un array list con tutte le righe della fattura fornitrice
    'passata come parametro che hanno una certa esenzione iva
    '**********************************************************
    Public Function RecuperaRigheFatturaConEsenzione(ByVal TipoFattura As TipoFatturaFornitore, ByVal ChiaveFattura As Integer, ByVal CodiceIvaEsenzione As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Dim MyCn As New OdbcConnection
        Try
            MyCn.ConnectionString = Login.DBAziendaString
            MyCn.Open()
            Dim Risultato As ArrayList = RecuperaRigheFatturaConEsenzione(MyCn, TipoFattura, ChiaveFattura, CodiceIvaEsenzione, RecuperaNote, ModalitaRecuperaNote)
            MyCn.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If MyCn.State <> Data.ConnectionState.Closed Then MyCn.Close()
        End Try
    End Function
    Public Function RecuperaRigheFatturaConEsenzione(ByRef DBdata As OdbcConnection, ByVal TipoFattura As TipoFatturaFornitore, ByVal ChiaveFattura As Integer, ByVal CodiceIvaEsenzione As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            ' Same as the fuller overload with no transaction.
            Return RecuperaRigheFatturaConEsenzione(DBdata, Nothing, TipoFattura, ChiaveFattura, CodiceIvaEsenzione, RecuperaNote, ModalitaRecuperaNote)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaRigheFatturaConEsenzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TipoFattura As TipoFatturaFornitore, ByVal ChiaveFattura As Integer, ByVal CodiceIvaEsenzione As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            Dim ListaRighe As New ArrayList
            Dim Note As New FunzioniCommenti(Login)

            Dim Stringa As String = "SELECT * FROM "
            ' TipoFattura picks the row table: dt_fatfor_racc for deposit invoices and
            ' dt_fatfor_rows for ordinary supplier invoices, with the same WHERE clause for both.
            Select Case TipoFattura
                Case TipoFatturaFornitore.FatturaAcconto
                    Stringa &= " dt_fatfor_racc"
                Case TipoFatturaFornitore.FatturaFornitore
                    Stringa &= " dt_fatfor_rows"
            End Select
            Stringa &= "  WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') AND CHIAVEFATTURA=" & ChiaveFattura
            Stringa &= " AND CODICEIVA=?"

            Dim cmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing = False Then
                cmd = New OdbcCommand(Stringa, DBdata, DBdataTran)
            Else
                cmd = New OdbcCommand(Stringa, DBdata)
            End If
            ' The VAT code is the command's only positional parameter; it is trimmed, and Nothing
            ' is sent as an empty string.
            cmd.Parameters.AddWithValue("@CODICEIVA", If(CodiceIvaEsenzione, "").Trim)
            Dim da As New OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            ' Dati is declared once, outside the loop: when RecuperaNote is True it is replaced on
            ' every row, and when False it stays Nothing for all rows.
            Dim Dati As ArrayList = Nothing

            For Each Riga In dt.Rows
                Select Case TipoFattura
                    Case TipoFatturaFornitore.FatturaAcconto
                        ' Deposit rows read their notes through PrelevaNoteRigaFatturaAcconto,
                        ' which takes no return mode, so ModalitaRecuperaNote only affects
                        ' ordinary invoice rows.
                        If RecuperaNote = True Then
                            Dati = PrelevaNoteRigaFatturaAcconto(DBdata, DBdataTran, Riga("CHIAVE"))
                        End If

                        ListaRighe.Add(RiempiStrutturaRigaFatturaAcconto(Riga, Dati))
                    Case TipoFatturaFornitore.FatturaFornitore
                        If RecuperaNote = True Then
                            Dati = RecuperaNoteRigaFattura(DBdata, DBdataTran, Riga("CHIAVE"), ModalitaRecuperaNote)
                        End If

                        ListaRighe.Add(RiempiStrutturaRigaFattura(Riga, Dati))
                End Select
            Next

            Return ListaRighe
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    '****************************************************
    'Funzione che restituisce una struttura contenente 
    'le note della fattura fornitore passata come parametro
    '****************************************************
    Public Function RecuperaNoteRigaFattura(ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Dim MyCn As New OdbcConnection
        Try
            MyCn.ConnectionString = Login.DBAziendaString
            MyCn.Open()
            ' Opens its own connection and passes Nothing as the transaction to the four-argument
            ' overload.
            Dim Risultato As ArrayList = RecuperaNoteRigaFattura(MyCn, Nothing, ChiaveRiga, ModalitaRestituzione)
            MyCn.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If MyCn.State <> Data.ConnectionState.Closed Then MyCn.Close()
        End Try
    End Function
    Public Function RecuperaNoteRigaFattura(ByRef DBdata As OdbcConnection, ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            ' Same as the four-argument overload with no transaction.
            Return RecuperaNoteRigaFattura(DBdata, Nothing, ChiaveRiga, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaNoteRigaFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            ' Hands the note table dt_fatfor_rows_note, a filter on the row key, the same
            ' connection and transaction, and the return mode to FunzioniCommenti.PrelevaNote,
            ' whose result is returned as is.
            Dim Note As New FunzioniCommenti(Login)
            Dim Filtro As New Specialized.StringCollection
            ' ChiaveRiga is an Integer, so the filter text holds only the number, for example
            ' CHIAVERIGA=42.
            Filtro.Add("CHIAVERIGA=" & ChiaveRiga)
            Dim NotNecessarie As New Specialized.StringCollection
            NotNecessarie.Add("CHIAVERIGA")
            NotNecessarie.Add("RIPORTASUFATTURA")
            Return Note.PrelevaNote(DBdata, DBdataTran, "dt_fatfor_rows_note", ModalitaRestituzione, Filtro, NotNecessarie, True, "", "CHIAVE")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    '****************************************************
    'Funzione che restituisce una lista dei ddt associate 
    'alla fattura fornitore specificata 
    'Il parametro restituito e' un sortedList in cui:
    '   chiave = chiave del ddt
    '   valore = arraylist che contine chiave dt, protocollo, data
    '****************************************************
    Public Function RecuperaDDTAssociateAFattura(ByVal ChiaveFattura As Integer) As SortedList
        Dim MyCn As New OdbcConnection
        Try
            ' This wrapper opens Login.DBString, while every other self-opening wrapper in this
            ' class opens Login.DBAziendaString.
            MyCn.ConnectionString = Login.DBString
            MyCn.Open()
            Dim Risultato As SortedList = RecuperaDDTAssociateAFattura(MyCn, Nothing, ChiaveFattura)
            MyCn.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If MyCn.State <> Data.ConnectionState.Closed Then MyCn.Close()
        End Try
    End Function
    Public Function RecuperaDDTAssociateAFattura(ByRef DBdata As OdbcConnection, ByVal ChiaveFattura As Integer) As SortedList
        Try
            ' Same as the three-argument overload with no transaction.
            Return RecuperaDDTAssociateAFattura(DBdata, Nothing, ChiaveFattura)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    '****************************************************
    'Scompone una lista di valori separati da virgola
    '(stringhe tra apici o numeri) nei singoli valori
    '****************************************************
    Private Function ScomponiListaValoriSql(ByVal Lista As String) As ArrayList
        Dim Valori As New ArrayList
        ' Lista.Trim would throw on Nothing, so callers must reject Nothing first, as the only
        ' caller here does by checking for a blank filter.
        Dim Testo As String = Lista.Trim
        Dim i As Integer = 0
        ' Each pass reads one value, either a quoted string or an unquoted number, and then
        ' expects either the end of the text or a comma followed by another value.
        Do While i < Testo.Length
            Do While i < Testo.Length AndAlso Char.IsWhiteSpace(Testo(i))
                i += 1
            Loop
            ' Inside quotes a doubled quote stands for one quote character, so 'O''Brien' yields
            ' O'Brien; a comma inside quotes stays part of the text.
            If i < Testo.Length AndAlso Testo(i) = "'"c Then
                Dim Valore As New System.Text.StringBuilder
                Dim Chiuso As Boolean = False
                i += 1
                Do While i < Testo.Length
                    If Testo(i) = "'"c Then
                        If i + 1 < Testo.Length AndAlso Testo(i + 1) = "'"c Then
                            Valore.Append("'"c)
                            i += 2
                        Else
                            Chiuso = True
                            i += 1
                            Exit Do
                        End If
                    Else
                        Valore.Append(Testo(i))
                        i += 1
                    End If
                Loop
                ' Reaching the end without a closing quote, as in 'abc, rejects the whole list.
                If Not Chiuso Then Throw New ArgumentException("Lista valori non valida", "Lista")
                Valori.Add(Valore.ToString)
            Else
                ' An unquoted value runs to the next comma or the end and must parse as Decimal
                ' with the invariant culture and Float style, which allows a sign, a decimal point
                ' and an exponent but no thousands separators. So 1.5e2 gives 150, 1,5 splits into
                ' 1 and 5, and an empty element as in 1,,2 is rejected.
                Dim Fine As Integer = Testo.IndexOf(","c, i)
                If Fine < 0 Then Fine = Testo.Length
                Dim Elemento As String = Testo.Substring(i, Fine - i).Trim
                Dim Numero As Decimal
                If Not Decimal.TryParse(Elemento, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Numero) Then
                    Throw New ArgumentException("Lista valori non valida", "Lista")
                End If
                ' Numbers are stored as Decimal and quoted values as String, so each ODBC
                ' parameter later carries that type.
                Valori.Add(Numero)
                ' i lands on the comma or on the end, ready for the separator check below.
                i = Fine
            End If
            Do While i < Testo.Length AndAlso Char.IsWhiteSpace(Testo(i))
                i += 1
            Loop
            ' After a value only whitespace may come before a comma or the end: 'a' 'b' throws,
            ' and so does a trailing comma as in 1,2, because no value follows it.
            If i < Testo.Length Then
                If Testo(i) <> ","c Then Throw New ArgumentException("Lista valori non valida", "Lista")
                i += 1
                If i >= Testo.Length Then Throw New ArgumentException("Lista valori non valida", "Lista")
            End If
        Loop
        ' Because of the Trim above, an empty or blank list leaves the loop at once; this check
        ' turns that case into the same ArgumentException.
        If Valori.Count = 0 Then Throw New ArgumentException("Lista valori non valida", "Lista")
        Return Valori
    End Function
End Class
