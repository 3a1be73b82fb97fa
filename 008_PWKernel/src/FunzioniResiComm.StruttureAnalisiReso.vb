' Defines the records for commercial returns (header, rows, attachments, communications, remaining
' quantities) and rebuilds each return's analysis rows. GeneraAnalisiPerRigheReso runs in the
' caller's transaction. It deletes the return's existing analysis rows, then matches each return
' row against earlier invoiced delivery rows for the billing customer and writes one analysis row
' per match through InserisciRowAnalisi. A row with no match gets a placeholder row. Overloads
' without a connection open their own connection and transaction and delegate to the transactional
' overload. Failures are logged and returned as False, -1 or Nothing instead of being thrown.
Imports TelnoVan.TelnoVan
Partial Public Class FunzioniResiComm

    Public Enum TipoNotaCredito
        QtaRicevute = 0
        QtaAutorizzate = 1
    End Enum

    Public Structure ComunicazioneResoComm
        Dim Chiave As Integer
        Dim KResoComm As Integer
        Dim CorpoMail As String
        Dim Destinatario As String
        Dim DataOraInvio As Date
        Dim Tipologia As Tipologia
        Dim UtenteCreazione As String
        Dim CC As String
    End Structure

    Public Enum Tipologia
        AutorizzazioneReso = 0
        LetteraChiusura = 1
    End Enum

    Public Enum StatoReso
        Nuovo = 0
        InAttesaRice = 1
        Ricevuto = 2
        Controllato = 3
        Chiuso = 4
        InAnalisi = 5
        InControllo = 6
    End Enum

    ''' <summary>
    ''' Header of a return. Data is an Integer that is compared directly with DATADDT in SQL,
    ''' Cliente is used to load the customer record, and valuta and magaOK feed the price tier
    ''' lookup.
    ''' </summary>
    Public Structure TestataReso
        Dim Chiave As Integer
        ''' <summary>
        ''' Compared numerically against dt_ddtven_rows.DATADDT, so it must use the same integer
        ''' encoding as that column.
        ''' </summary>
        Dim Data As Integer
        Dim Cliente As String
        Dim ClienteFatturazione As String
        Dim Numero As String
        Dim StatoReso As StatoReso
        Dim Archiviato As Boolean
        Dim ChiaveDDT As String
        Dim magaRice As String 'lo usiamo per controllori e ricevitori, quindi mettiamo un riferimento ad un magazzino generico
        Dim magaOK As String
        Dim magaRot As String
        Dim magaRip As String
        Dim causale As String
        Dim valuta As String
        Dim KFattColl As String

        Dim Vettore As String
        Dim InviatoFileRitiro As Boolean
        Dim ContattoRitiro As Integer
        Dim DataOraRitiro As Date
        Dim DescNaturaMerce As String
        Dim PesoNetto As Decimal
        Dim PesoLordo As Decimal
        Dim TotaleColli As Integer
        Dim ColliSfusi As Integer
        Dim Pallet As Integer
        Dim PesoPallet As Decimal
        Dim TotaleVolume As Decimal
        Dim OraAperturaIni1 As Decimal
        Dim OraAperturaFin1 As Decimal
        Dim OraAperturaIni2 As Decimal
        Dim OraAperturaFin2 As Decimal

        Dim Categoria As String
    End Structure
    ''' <summary>
    ''' One row of a return. ChiaveRiga links it to its analysis rows, and Quantita is the amount
    ''' that analysis spreads over matching deliveries.
    ''' </summary>
    Public Structure RigaReso
        Dim Stato As String
        Dim ChiaveRiga As Integer
        Dim ChiaveReso As Integer
        Dim CodiceProdotto As String
        Dim UM As String
        Dim Quantita As Decimal
        Dim QuantitaRicevuta As Decimal
        Dim PrezzoNettoVendita As Decimal
        Dim ValoreProposto As Decimal 'valore in calcoli / valore in analisi
        Dim Nota As String
        Dim QuantitaAMagazzino As Decimal
        Dim QuantitaRottamati As Decimal
        Dim QuantitaDaSistemare As Decimal
        Dim MovConferma As String
        Dim Prezzo As Decimal
        Dim QuantitaaMagazzinoSpostata As Decimal
        Dim QuantitaRottamatiSpostata As Decimal
        Dim QuantitaDaSistemareSpostata As Decimal
    End Structure

    Public Structure AllegatoReso
        Dim Chiave As Integer
        Dim ChiaveReso As Integer
        Dim CodiceDocumento As Integer
        Dim Descrizione As String
        Dim TipoDocumento As String
    End Structure
    Public Structure ResiduoRigaReso
        Dim ChiaveReso As Integer
        Dim ChiaveRigaReso As Integer
        Dim ChiaveDDTFor As Integer
        Dim CodiceProdotto As String
        Dim Quantita As Decimal
        Dim ChiaveTestataLotto As Decimal
    End Structure

    ''' <summary>
    ''' Si prelevano le quantita presenti in Reso Comm, con iuna certa causale (analisi),
    ''' relativo ad una certa testata (causale, cliente)
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ListaParametri"></param>
    ''' <param name="ChiaveReso"></param>
    ''' <returns></returns>
    Public Function GeneraAnalisiPerRigheReso(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ListaParametri As Dictionary(Of String, String), ByVal ChiaveReso As Integer) As Boolean
        Try


            Dim DdTfunc As New FunzioniDDTVendita(Login)
            Dim ftfunc As New FunzioniFattureVendita(Login)
            Dim fL As New FunzioniListini(Login)
            Dim felem As New FunzioniElementi(Login)
            Dim q1, q2 As Decimal
            Dim sListino As String = ""
            q1 = 0
            q2 = 0

            Dim elencoCausale As String = ""
            ' The parameter must hold a comma-separated list of invoice causali. If it is missing
            ' or blank, elencoCausale stays empty and the next check throws.
            If ListaParametri.ContainsKey("ELENCOCAUSALIFATTUREANALISIRESO") AndAlso Trim(ListaParametri("ELENCOCAUSALIFATTUREANALISIRESO")) <> "" Then
                elencoCausale = Trim(ListaParametri("ELENCOCAUSALIFATTUREANALISIRESO"))
            End If
            If Not elencoCausale.Trim <> "" Then
                Throw New Exception("er_ELENCOCAUSALIFATTUREANALISIRESO_vuoto")
            End If

            Dim sSQL As String = ""
            Dim finalLotto As FunzioniListini.Scaglione
            Dim ListinoOriginale As Decimal = 0
            Dim ValoreAnalisi As Decimal = 0

            'recupero reso e testata reso
            Dim TestataReso As TestataReso = RecuperaTestataReso(DBdata, DBdataTran, ChiaveReso)
            ' A key of 0 means the header was not found.
            If Not TestataReso.Chiave > 0 Then
                Throw New Exception("er_RecuperaTestataReso_" & ChiaveReso)
            End If

            'elimino righe analisi presenti
            If Not EliminaAnalisiReso(DBdata, DBdataTran, TestataReso.Chiave) Then
                Throw New Exception("er_EliminaAnalisiReso_" & TestataReso.Chiave)
            End If

            'recupero Cliente associato alla testata
            Dim elemFattura As FunzioniElementi.AnagraficaElementi = felem.PrelevaAnagraficaElementi(TestataReso.Cliente, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, True, False, False)
            ' An empty Codice means the customer record could not be loaded.
            If elemFattura.Codice = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataReso.Chiave)
            End If

            Dim AnalisiVuota As Boolean = True
            'recupero delle righe reso
            Dim ArrRowsReso As ArrayList = RecuperaRigheReso(DBdata, DBdataTran, TestataReso.Chiave)
            For Each RowReso As RigaReso In ArrRowsReso
                ' Reset for every return row, and cleared only when at least one matching delivery
                ' is processed.
                AnalisiVuota = True
                ' Values are used exactly as split, so any spaces around the commas stay in each
                ' causale.
                Dim listaCausali As String() = elencoCausale.Split(","c)
                sSQL = " SELECT "
                sSQL &= " dt_resi_rows.QUANTITA, dt_resi_rows.UM,dt_resi_rows.CODICEPRODOTTO, "
                sSQL &= " dt_ddtven_rows.CHIAVE AS CHIAVERIGADDT, dt_ddtven_rows.NUMERODDT, dt_ddtven_rows.DATADDT,"
                sSQL &= " dt_fatven_rows.CHIAVE AS CHIAVERIGAFATTURA, dt_fatven_rows.VATOTVA, dt_fatven_rows.QUANTITA AS QTAFTT "
                sSQL &= " FROM dt_resi_head "
                sSQL &= " LEFT JOIN dt_resi_rows on dt_resi_head.CHIAVE = dt_resi_rows.CHIAVERESO "
                ' Deliveries are matched by billing customer and product code, and only rows that
                ' have an invoice row with one of the listed causali are kept.
                sSQL &= " LEFT JOIN dt_ddtven_rows on dt_resi_head.CLIENTEFATTURAZIONE = dt_ddtven_rows.CLIENTEFATTURAZIONE AND dt_resi_rows.CODICEPRODOTTO = dt_ddtven_rows.CODICEARTICOLO "
                sSQL &= " LEFT JOIN dt_fatven_rows on dt_ddtven_rows.CHIAVEDDT = dt_fatven_rows.CHIAVEDDT AND dt_ddtven_rows.CHIAVE = dt_fatven_rows.CHIAVERIGADDT AND dt_resi_rows.CODICEPRODOTTO = dt_fatven_rows.CODICEARTICOLO "
                sSQL &= " LEFT JOIN dt_resi_analisi_rows on dt_resi_analisi_rows.CHIAVERIGARESO = dt_resi_rows.CHIAVERIGA AND dt_resi_analisi_rows.CHIAVERIGADDT = dt_ddtven_rows.CHIAVE "
                ' Delivery rows already linked to this return row by an analysis row are excluded.
                sSQL &= " WHERE dt_resi_analisi_rows.CHIAVE IS NULL "
                sSQL &= " AND dt_ddtven_rows.CHIAVE IS NOT NULL "
                sSQL &= " AND dt_fatven_rows.CHIAVE IS NOT NULL "
                sSQL &= " AND dt_fatven_rows.CAUSALE IN (" & String.Join(",", Enumerable.Repeat("?", listaCausali.Length)) & ")"
                ' Only deliveries dated on or before the return date are considered, newest first,
                ' so the most recent delivery is consumed first.
                sSQL &= " AND dt_ddtven_rows.DATADDT <= " & TestataReso.Data
                sSQL &= " AND dt_resi_rows.CHIAVERIGA = " & RowReso.ChiaveRiga
                sSQL &= " ORDER BY dt_ddtven_rows.DATADDT DESC "

                Dim objCommand As Odbc.OdbcCommand = Nothing
                objCommand = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
                ' ODBC placeholders are positional, so the parameters must be added in the same
                ' order and number as the "?" marks built for listaCausali. The parameter name is
                ' ignored.
                For Each causaleElenco As String In listaCausali
                    objCommand.Parameters.AddWithValue("@CAUSALE", causaleElenco)
                Next
                Dim objAdapter As New Odbc.OdbcDataAdapter(objCommand)
                Dim rsTemp As New DataTable()
                objAdapter.Fill(rsTemp)


                ' q1 holds the return row's quantity still to be assigned. The price variables are
                ' reset so values from the previous return row cannot leak into this one.
                q1 = RowReso.Quantita
                ListinoOriginale = 0
                ValoreAnalisi = 0
                finalLotto = New FunzioniListini.Scaglione
                sListino = ""
                ' A customer-specific list is passed to the tier lookup only when financial
                ' attributes exist (Codice above 0) and name a non-blank sales list. Otherwise an
                ' empty list name is passed.
                If elemFattura.AttributiFinanziari.Codice > 0 AndAlso Trim(elemFattura.AttributiFinanziari.ListinoVendita) <> "" Then
                    'Recupero eventualmente il listino speciale e i parametri speciali dei clienti
                    sListino = elemFattura.AttributiFinanziari.ListinoVendita
                End If

                For Each row As DataRow In rsTemp.Rows

                    ' QUANTITA is the return row's own quantity from dt_resi_rows. The loop stops
                    ' at the first row once q1 reaches 0 or that quantity is blank or not
                    ' positive.
                    If q1 > 0 AndAlso (row("QUANTITA") & "").Trim <> "" AndAlso Decimal.Parse((row("QUANTITA") & "").Trim) > 0 Then
                        AnalisiVuota = False
                        ' bisogna gestire con le quantita parziali dei reso
                        If Decimal.Parse((row("QUANTITA") & "").Trim) >= q1 Then
                            q2 = Decimal.Parse((row("QUANTITA") & "").Trim)
                        Else
                            q2 = q1
                        End If

                        ListinoOriginale = 0
                        ' The unit value comes from the invoice row: VATOTVA divided by the
                        ' invoiced quantity, e.g. 120 / 4 = 30. A zero QTAFTT raises an exception,
                        ' which makes the whole method return False.
                        ValoreAnalisi = Decimal.Parse((row("VATOTVA") & "").Trim) / Decimal.Parse((row("QTAFTT") & "").Trim)
                        ' The price tier is looked up for the product at the return date, as a
                        ' TipoOrdine.notaaccreditofor order for this customer, in warehouse
                        ' magaOK. If no tier is found (Chiave 0), ListinoOriginale stays 0.
                        finalLotto = fL.RecuperaScaglioneValiditaAl(DBdata, DBdataTran, Trim(RowReso.CodiceProdotto), TestataReso.Data, Decimal.Parse(row("QUANTITA")), TestataReso.valuta, elemFattura.Tipo, TipoOrdine.notaaccreditofor, elemFattura.Codice, elemFattura.ClienteFatturazione, elemFattura.CategoriaAppartenenza, elemFattura.Consorzio, elemFattura.Associazione, "", False, sListino, TestataReso.magaOK, "", 0)
                        If finalLotto.Chiave > 0 Then
                            ListinoOriginale = fL.CalcolaListinoDettagliato(finalLotto).ValoreFinaleReale
                        End If
                        ' Not applies to the whole comparison, so only the -1 failure result
                        ' throws. A returned key of 0 is accepted. The delivery and invoice keys
                        ' are passed as trimmed strings and converted to Integer.
                        If Not InserisciRowAnalisi(DBdata, DBdataTran, RowReso.ChiaveRiga, RowReso.CodiceProdotto, (row("CHIAVERIGADDT") & "").Trim, q2, ValoreAnalisi, (row("CHIAVERIGAFATTURA") & "").Trim, (row("UM") & "").Trim, ListinoOriginale) >= 0 Then
                            Throw New Exception("er_InserisciRowAnalisi_" & RowReso.ChiaveReso & "_" & RowReso.ChiaveRiga)
                        End If
                        q1 = q1 - q2
                    Else
                        Exit For
                    End If

                Next

                ' When no delivery qualifies, a placeholder analysis row is written with delivery,
                ' invoice, quantity and price all 0. It still carries the list price computed for
                ' the full return quantity.
                If AnalisiVuota Then
                    ListinoOriginale = 0
                    finalLotto = fL.RecuperaScaglioneValiditaAl(DBdata, DBdataTran, Trim(RowReso.CodiceProdotto), TestataReso.Data, RowReso.Quantita, TestataReso.valuta, elemFattura.Tipo, TipoOrdine.notaaccreditofor, elemFattura.Codice, elemFattura.ClienteFatturazione, elemFattura.CategoriaAppartenenza, elemFattura.Consorzio, elemFattura.Associazione, "", False, sListino, TestataReso.magaOK, "", 0)
                    If finalLotto.Chiave > 0 Then
                        ListinoOriginale = fL.CalcolaListinoDettagliato(finalLotto).ValoreFinaleReale
                    End If
                    If Not InserisciRowAnalisi(DBdata, DBdataTran, RowReso.ChiaveRiga, RowReso.CodiceProdotto, 0, 0, 0, 0, RowReso.UM, ListinoOriginale) >= 0 Then
                        Throw New Exception("er_InserisciRowAnalisi_COMBNONTROVATA_" & RowReso.ChiaveReso & "_" & RowReso.ChiaveRiga)
                    End If
                End If

            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the deletion in its own connection and transaction: commit on success, rollback on
    ''' failure, and the connection is always closed.
    ''' </summary>
    Public Function EliminaAnalisiReso(ByVal ChiaveReso As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString 'impostazione della stringa connessione
            DBdata.Open() 'apertura della connessione
            DBdataTran = DBdata.BeginTransaction
            If Not EliminaAnalisiReso(DBdata, DBdataTran, ChiaveReso) Then
                Throw New Exception("er_EliminaAnalisiReso")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes, for every row of the return, the analysis rows whose CHIAVERIGARESO matches. A
    ''' return with no rows deletes nothing and returns True.
    ''' </summary>
    Public Function EliminaAnalisiReso(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef ChiaveReso As Integer) As Boolean
        Try
            Dim ArrRowsReso As ArrayList = RecuperaRigheReso(DBdata, DBdataTran, ChiaveReso)

            For Each RowReso As RigaReso In ArrRowsReso
                Dim Filtri As New Specialized.StringCollection
                Filtri.Add("CHIAVERIGARESO=" & RowReso.ChiaveRiga)
                ' A negative result from Utility.DeleteRecord counts as failure. Any earlier
                ' deletions are left for the caller's transaction to roll back.
                If Utility.DeleteRecord(DBdata, DBdataTran, "dt_resi_analisi_rows", Filtri) < 0 Then Throw New Exception("ErrDelete")
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creata a partire dalla chiave di riga da quale ereditiamo solo alcuni riferimenti
    ''' </summary>
    ''' <param name="KRigaResoComm"></param>
    ''' <param name="Prodotto"></param>
    ''' <param name="ChiaveRigaDDT"></param>
    ''' <param name="Quantita"></param>
    ''' <param name="Prezzo"></param>
    ''' <param name="UM"></param>
    ''' <param name="PrezzoListino"></param>
    ''' <returns>Chiave della riga creata</returns>
    Public Function InserisciRowAnalisi(ByVal KRigaResoComm As Integer, ByVal Prodotto As String, ByVal ChiaveRigaDDT As Integer, ByVal Quantita As Decimal, ByVal Prezzo As Decimal, ByVal ChiaveRigaFTT As Integer, ByVal UM As String, ByVal PrezzoListino As Decimal) As Integer
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString 'impostazione della stringa connessione
            DBdata.Open() 'apertura della connessione
            DBdataTran = DBdata.BeginTransaction
            Dim ChiaveRiga As Integer = InserisciRowAnalisi(DBdata, DBdataTran, KRigaResoComm, Prodotto, ChiaveRigaDDT, Quantita, Prezzo, ChiaveRigaFTT, UM, PrezzoListino)
            If Not ChiaveRiga > 0 Then
                Throw New Exception("er_InserisciRowAnalisi")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return ChiaveRiga
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserts one analysis row and returns its key, or -1 on any error. Without a transaction the
    ''' statement runs directly on the connection.
    ''' </summary>
    Public Function InserisciRowAnalisi(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KRigaResoComm As Integer, ByVal Prodotto As String, ByVal ChiaveRigaDDT As Integer, ByVal Quantita As Decimal, ByVal Prezzo As Decimal, ByVal ChiaveRigaFTT As Integer, ByVal UM As String, ByVal PrezzoListino As Decimal) As Integer
        Try
            Dim sSQL As String
            sSQL = "INSERT INTO dt_resi_analisi_rows (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,CHIAVE,CHIAVERIGARESO,CHIAVERIGADDT,CHIAVERIGAFTT,PRODOTTO,QUANTITA,PREZZO,UM,PREZZOLISTINO)"
            ' The "?" marks stand for USERINUSE, PWUTENTE, PWPROGRAMMA, DITTA and UM in that
            ' order, and they must match the order of the AddWithValue calls below.
            sSQL &= " VALUES(0,?,'',CURRENT_TIMESTAMP,?,?,'',?,"
            ' The new key is computed in the same statement as the current maximum plus 1, or 1
            ' when the table is empty.
            sSQL &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_resi_analisi_rows AS NEWK),"
            sSQL &= KRigaResoComm & ","
            sSQL &= ChiaveRigaDDT & ","
            sSQL &= ChiaveRigaFTT & ","
            sSQL &= "'" & Utility.ValidateString(Prodotto & "", MatchType.SqlText) & "',"
            ' Numbers are rounded to 6 decimals and written into the SQL text with "." as the
            ' separator. Any comma produced by the current culture's formatting is replaced.
            sSQL &= Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            sSQL &= Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
            sSQL &= "?,"
            sSQL &= Math.Round(PrezzoListino, 6).ToString.Replace(",", ".")
            sSQL &= ")"
            Dim objCommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                objCommand = New Odbc.OdbcCommand(sSQL, DBdata)
            Else
                objCommand = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            objCommand.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            objCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            objCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            objCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            objCommand.Parameters.AddWithValue("@UM", UM & "")
            Dim records = objCommand.ExecuteNonQuery()
            ' Exactly one inserted row is required. Any other count goes to the error path and
            ' returns -1.
            If records <> 1 Then Throw New Exception()


            Dim ChiaveInsert As Integer = 0
            'recupero della chiave appena inserita
            sSQL = "SELECT MAX(CHIAVE) FROM dt_resi_analisi_rows WHERE USERINUSE=?"
            If DBdataTran Is Nothing Then
                objCommand = New Odbc.OdbcCommand(sSQL, DBdata)
            Else
                objCommand = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            objCommand.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            Dim Chiave As String = objCommand.ExecuteScalar() & ""
            ' A NULL result concatenates to an empty string, so the method then returns 0.
            If Chiave <> "" Then
                ChiaveInsert = Integer.Parse(Chiave)
            End If

            Return ChiaveInsert
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Updates the price of one analysis row by key and returns False unless exactly one row
    ''' changed. This covers an unknown key as well as errors.
    ''' </summary>
    Public Function ModificaPrezzoRigaAnalisi(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KRigaAnalisi As Integer, ByVal Prezzo As Decimal) As Boolean
        Try
            Dim sSQL As String = "UPDATE dt_resi_analisi_rows "
            sSQL &= " SET PREZZO = " & Math.Round(Prezzo, 6).ToString.Replace(",", ".")
            sSQL &= " WHERE CHIAVE =" & KRigaAnalisi
            Dim objCommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                objCommand = New Odbc.OdbcCommand(sSQL, DBdata)
            Else
                objCommand = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            Dim records = objCommand.ExecuteNonQuery()
            If records <> 1 Then Throw New Exception()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection without a transaction. On error it returns Nothing, which for
    ''' Boolean is False, so a failure reads the same as "no analysis data".
    ''' </summary>
    Public Function PresenzaDatiAnalisi(ByVal ChiaveReso As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            PresenzaDatiAnalisi = PresenzaDatiAnalisi(DBdata, Nothing, ChiaveReso)
            DBdata.Close()
            Return PresenzaDatiAnalisi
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
    ''' Delegates with no transaction. Errors again come back as False.
    ''' </summary>
    Public Function PresenzaDatiAnalisi(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveReso As Integer) As Boolean
        Try
            Return PresenzaDatiAnalisi(DBdata, Nothing, ChiaveReso)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True when at least one analysis row belongs to a row of the given return and to the
    ''' current company, or has no company set.
    ''' </summary>
    Public Function PresenzaDatiAnalisi(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveReso As Integer) As Boolean
        Try
            Dim sSQL As String = "SELECT * FROM dt_resi_analisi_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            ' ChiaveReso is written into the SQL text, while the company code is bound as the only
            ' "?" parameter.
            sSQL &= " AND CHIAVERIGARESO IN ( SELECT CHIAVERIGA FROM dt_resi_rows WHERE CHIAVERESO = " & ChiaveReso & " )"

            Dim objCommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                objCommand = New Odbc.OdbcCommand(sSQL, DBdata)
            Else
                objCommand = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            objCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim objAdapter As New Odbc.OdbcDataAdapter(objCommand)
            Dim rsTemp As New DataTable
            objAdapter.Fill(rsTemp)

            If rsTemp.Rows.Count >= 1 Then
                Return True
            ElseIf rsTemp.Rows.Count = 0 Then
                Return False
            Else : Throw New Exception("er_PresenzaDatiAnalisi_" & ChiaveReso)
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
