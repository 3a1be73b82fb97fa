Imports System.Data.Odbc

Partial Public Class FunzioniPegasoWeb


#Region "Banche Azienda"
    ''' <summary>
    ''' Ritorna una struttura con i dati della banca, o una struttura vuota in caso di errore.
    ''' </summary>
    ''' <param name="DBsys">Connessione al DB di sistema.</param>
    ''' <param name="DBsysTran">Transazione nell'ambito del DB di sistema.</param>
    ''' <param name="CodiceBanca">Codice della banca da recuperare.</param>
    ''' <returns>Un'istanza della struttura che contiene i dati della banca.</returns>
    Public Function RecuperaBancaAzienda(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal CodiceBanca As String, Optional ByVal FiltraStato As Boolean = True) As StrutturaBancaAzienda
        Try
            Dim Banca As New StrutturaBancaAzienda
            ' Rows with a null or empty CODICEAZIENDA are shared by every company, so they match
            ' alongside the rows of Login.Azienda.
            Dim SQLString As String = "SELECT * FROM an_aziende_bank WHERE (CODICEAZIENDA IS NULL OR CODICEAZIENDA='' OR CODICEAZIENDA=?)"
            If FiltraStato = True Then
                ' Rows with STATO null or empty count as active, and new rows are inserted with
                ' STATO ''. Passing FiltraStato False also returns rows whose STATO is set.
                SQLString += " AND (STATO IS NULL OR STATO='') "
            End If
            SQLString += " AND CODICEBANCA=?"
            ' ODBC binds the ? placeholders by position, not by name. The parameters below must be
            ' added in the same order as the placeholders: company first, then bank code.
            Dim myCommand As New OdbcCommand(SQLString, DBsys)
            If Not DBsysTran Is Nothing Then
                ' When the connection has a pending transaction, an ODBC command must be enlisted
                ' in it or execution throws. The command is rebuilt here with the transaction for
                ' that reason.
                myCommand = New OdbcCommand(SQLString, DBsys, DBsysTran)
            End If
            ' Appending "" turns a Nothing value into an empty string, so the parameter always
            ' carries a string and never Nothing.
            myCommand.Parameters.AddWithValue("@CODICEAZIENDA", Login.Azienda & "")
            myCommand.Parameters.AddWithValue("@CODICEBANCA", CodiceBanca & "")
            Dim da As New OdbcDataAdapter(myCommand)
            Dim dt As New DataTable
            ' Fill loads every row into memory. The reader below walks the DataTable, not the
            ' connection, so the connection is free again once Fill returns.
            da.Fill(dt)
            Dim dr As IDataReader = dt.CreateDataReader
            ' Each row overwrites Banca, so when several rows match (for example, a shared row and
            ' a company row with the same code), the last one read is returned. With no row, the
            ' empty structure is returned, the same value as on error.
            While dr.Read
                Banca = RiempiStrutturaBancaAzienda(dr)
            End While
            dr.Close()
            Return Banca
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New StrutturaBancaAzienda
        End Try
    End Function

    ''' <summary>
    ''' Ritorna una struttura con i dati della banca predefinita o una struttura vuota in caso di errore.
    ''' </summary>
    Public Function RecuperaBancaAziendaPredefinita() As StrutturaBancaAzienda
        ' Opens its own connection without a transaction, and closes it on every path through the
        ' Finally block.
        Dim DBsys As New OdbcConnection
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            Dim Banca As StrutturaBancaAzienda = RecuperaBancaAziendaPredefinita(DBsys, Nothing)
            DBsys.Close()
            Return Banca
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New StrutturaBancaAzienda
        Finally
            ' Covers the case where the inner call or Close throws after Open succeeded.
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Ritorna una struttura con i dati della banca predefinita o una struttura vuota in caso di errore.
    ''' </summary>
    ''' <param name="DBsys">Connessione al DB di sistema.</param>
    Public Function RecuperaBancaAziendaPredefinita(ByRef DBsys As OdbcConnection) As StrutturaBancaAzienda
        Try
            ' Shortcut for callers that already hold an open connection but no transaction.
            Return RecuperaBancaAziendaPredefinita(DBsys, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New StrutturaBancaAzienda
        End Try
    End Function

    ''' <summary>
    ''' Ritorna una struttura con i dati della banca predefinita o una struttura vuota in caso di errore.
    ''' </summary>
    ''' <param name="DBsys">Connessione al DB di sistema.</param>
    ''' <param name="DBsysTran">Transazione nell'ambito del DB di sistema.</param>
    Public Function RecuperaBancaAziendaPredefinita(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction) As StrutturaBancaAzienda
        Try
            Dim Banca As New StrutturaBancaAzienda
            ' PREDEFINITO=1 is the flag that InserisciBancaAzienda clears to 0 on the other banks
            ' of the company.
            Dim SQLString As String = "SELECT * FROM an_aziende_bank WHERE (STATO IS NULL OR STATO='') AND (CODICEAZIENDA IS NULL OR CODICEAZIENDA='' OR CODICEAZIENDA=?)"
            SQLString += " AND PREDEFINITO=1"
            Dim myCommand As New OdbcCommand(SQLString, DBsys)
            If Not DBsysTran Is Nothing Then
                myCommand = New OdbcCommand(SQLString, DBsys, DBsysTran)
            End If
            myCommand.Parameters.AddWithValue("@CODICEAZIENDA", Login.Azienda & "")
            Dim da As New OdbcDataAdapter(myCommand)
            Dim dt As New DataTable
            da.Fill(dt)
            Dim dr As IDataReader = dt.CreateDataReader
            ' If more than one active row is flagged as default, the last row read wins. With
            ' none, an empty structure is returned.
            While dr.Read
                Banca = RiempiStrutturaBancaAzienda(dr)
            End While
            dr.Close()
            Return Banca
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New StrutturaBancaAzienda
        End Try
    End Function

    ''' <summary>
    ''' Ritorna un'array di banche azienda associate ad un conto contabile.
    ''' </summary>
    ''' <param name="ContoCoge">Conto contabile.</param>
    ''' <returns>Array di banche azienda.</returns>
    Public Function RecuperaListaBancaAziendaDaContoCoge(ByVal ContoCoge As String) As ArrayList
        ' Returns Nothing on error but an empty ArrayList when no bank matches, so callers can
        ' tell the two apart.
        Dim DBsys As New OdbcConnection
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            Dim Banche As ArrayList = RecuperaListaBancaAziendaDaContoCoge(DBsys, Nothing, ContoCoge)
            DBsys.Close()
            Return Banche
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Ritorna un'array di banche azienda associate ad un conto contabile.
    ''' </summary>
    ''' <param name="DBsys">Connessione al DB di sistema.</param>
    ''' <param name="ContoCoge">Conto contabile.</param>
    ''' <returns>Array di banche azienda.</returns>
    Public Function RecuperaListaBancaAziendaDaContoCoge(ByRef DBsys As OdbcConnection, ByVal ContoCoge As String) As ArrayList
        Try
            Return RecuperaListaBancaAziendaDaContoCoge(DBsys, Nothing, ContoCoge)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna un'array di banche azienda associate ad un conto contabile.
    ''' </summary>
    ''' <param name="DBsys">Connessione al DB di sistema.</param>
    ''' <param name="ContoCoge">Conto contabile.</param>
    ''' <returns>Array di banche azienda.</returns>
    Public Function RecuperaListaBancaAziendaDaContoCoge(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal ContoCoge As String) As ArrayList
        Try

            ' Each element is the structure built by RiempiStrutturaBancaAzienda for one matching
            ' row, in the order the rows were read.
            Dim Banche As New ArrayList
            Dim SQLString As String = "SELECT * FROM an_aziende_bank WHERE (STATO IS NULL OR STATO='') AND (CODICEAZIENDA IS NULL OR CODICEAZIENDA='' OR CODICEAZIENDA=?)"
            SQLString += " AND CONTOCOGE=?"
            Dim myCommand As New OdbcCommand(SQLString, DBsys)
            If Not DBsysTran Is Nothing Then
                myCommand = New OdbcCommand(SQLString, DBsys, DBsysTran)
            End If
            ' Placeholder order is company, then CONTOCOGE. The parameters must be added in that
            ' order.
            myCommand.Parameters.AddWithValue("@CODICEAZIENDA", Login.Azienda & "")
            myCommand.Parameters.AddWithValue("@CONTOCOGE", ContoCoge & "")
            Dim da As New OdbcDataAdapter(myCommand)
            Dim dt As New DataTable
            da.Fill(dt)
            Dim dr As IDataReader = dt.CreateDataReader
            While dr.Read
                Banche.Add(RiempiStrutturaBancaAzienda(dr))
            End While
            dr.Close()
            Return Banche
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Concatena i codici delle banche azienda associate ad un conto contabile e ne ritorna il valore.
    ''' </summary>
    ''' <param name="ContoCoge">Conto contabile.</param>
    ''' <returns>stringa</returns>
    Public Function RecuperaCodiciBancaAziendaDaContoCoge(ByVal ContoCoge As String) As String
        Dim DBsys As New OdbcConnection
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            Dim Codici As String = RecuperaCodiciBancaAziendaDaContoCoge(DBsys, Nothing, ContoCoge)
            DBsys.Close()
            Return Codici
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' This wrapper returns "" on error, while the two overloads below return Nothing.
            ' Callers may receive either.
            Return ""
        Finally
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Concatena i codici delle banche azienda associate ad un conto contabile e ne ritorna il valore.
    ''' </summary>
    ''' <param name="DBsys">Connessione al DB di sistema.</param>
    ''' <param name="ContoCoge">Conto contabile.</param>
    ''' <returns>stringa</returns>
    Public Function RecuperaCodiciBancaAziendaDaContoCoge(ByRef DBsys As OdbcConnection, ByVal ContoCoge As String) As String
        Try
            Return RecuperaCodiciBancaAziendaDaContoCoge(DBsys, Nothing, ContoCoge)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Concatena i codici delle banche azienda associate ad un conto contabile e ne ritorna il valore.
    ''' </summary>
    ''' <param name="DBsys">Connessione al DB di sistema.</param>
    ''' <param name="ContoCoge">Conto contabile.</param>
    ''' <returns>stringa</returns>
    Public Function RecuperaCodiciBancaAziendaDaContoCoge(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal ContoCoge As String) As String
        Try

            Dim codice As String = ""

            Dim SQLString As String = "SELECT CODICEBANCA FROM an_aziende_bank WHERE (STATO IS NULL OR STATO='') AND (CODICEAZIENDA IS NULL OR CODICEAZIENDA='' OR CODICEAZIENDA=?)"
            SQLString += " AND CONTOCOGE=?"
            Dim myCommand As New OdbcCommand(SQLString, DBsys)
            If Not DBsysTran Is Nothing Then
                myCommand = New OdbcCommand(SQLString, DBsys, DBsysTran)
            End If
            myCommand.Parameters.AddWithValue("@CODICEAZIENDA", Login.Azienda & "")
            myCommand.Parameters.AddWithValue("@CONTOCOGE", ContoCoge & "")
            Dim da As New OdbcDataAdapter(myCommand)
            Dim dt As New DataTable
            da.Fill(dt)
            Dim dr As IDataReader = dt.CreateDataReader
            While dr.Read
                ' Each code is trimmed and followed by a comma. For example, rows "B01 " and "B02"
                ' give "B01,B02,".
                codice &= (dr.Item("CODICEBANCA") & "").Trim & ","
            End While
            dr.Close()

            ' Strips the trailing commas, so "B01,B02," becomes "B01,B02". With no rows, codice
            ' stays "". An empty code in the middle leaves a double comma, as in "B01,,B02".
            If (codice & "").Trim.EndsWith(",") Then codice = (codice & "").Trim.TrimEnd(","c)
            Return codice
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna un hashtable di istanze della struttura della banca o Nothing in caso di errore.
    ''' </summary>
    ''' <returns>Hash di stutture StrutturaBancaAzienda.</returns>
    Public Function RecuperaHashBancheAzienda() As SortedList
        Dim DBsys As New OdbcConnection
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            Dim banche As SortedList = RecuperaHashBancheAzienda(DBsys, Nothing)
            DBsys.Close()
            Return banche
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Ritorna un hashtable di istanze della struttura della banca o Nothing in caso di errore.
    ''' </summary>
    ''' <param name="DBsys">Connessione al DB di sistema.</param>
    ''' <returns>Hash di stutture StrutturaBancaAzienda.</returns>
    Public Function RecuperaHashBancheAzienda(ByRef DBsys As OdbcConnection) As SortedList
        Try
            Return RecuperaHashBancheAzienda(DBsys, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna un hashtable di istanze della struttura della banca o Nothing in caso di errore.
    ''' </summary>
    ''' <param name="DBsys">Connessione al DB di sistema.</param>
    ''' <param name="DBsysTran">Transazione nell'ambito del DB di sistema.</param>
    ''' <returns>Hash di stutture StrutturaBancaAzienda.</returns>
    Public Function RecuperaHashBancheAzienda(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction) As SortedList
        Try

            Dim Banche As New SortedList
            ' Unlike the other reads, this one matches CODICEAZIENDA exactly, so shared rows with
            ' a null or empty company are not included.
            Dim SQLString As String = "SELECT * FROM an_aziende_bank WHERE CODICEAZIENDA=? " & _
                                      "AND (STATO IS NULL OR STATO='')"
            Dim myCommand As New OdbcCommand(SQLString, DBsys)
            If Not DBsysTran Is Nothing Then
                myCommand = New OdbcCommand(SQLString, DBsys, DBsysTran)
            End If
            myCommand.Parameters.AddWithValue("@CODICEAZIENDA", Login.Azienda & "")
            Dim da As New OdbcDataAdapter(myCommand)
            Dim dt As New DataTable
            da.Fill(dt)
            Dim dr As IDataReader = dt.CreateDataReader
            While dr.Read
                ' Keys are the CODICEBANCA values, kept sorted. SortedList.Add throws on a
                ' duplicate or null key, so two active rows with the same code for the company
                ' make the whole call return Nothing.
                Banche.Add(dr.Item("CODICEBANCA"), RiempiStrutturaBancaAzienda(dr))
            End While
            dr.Close()
            Return Banche
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserisce all'interno della tabella banche peg.
    ''' </summary>
    ''' <param name="codiceBanca">Codice della banca.</param>
    ''' <param name="iban">Iban della banca.</param>
    ''' <param name="sia">Sia della banca.</param>
    ''' <param name="descrizione">Descrizione della banca.</param>
    ''' <param name="codiceAzienda">Azienda da associare.</param>
    ''' <param name="localita">Località.</param>
    ''' <param name="indirizzo">Indirizzo.</param>
    ''' <param name="civico">Civico.</param>
    ''' <param name="cap">Codice di Avviamento Postale.</param>
    ''' <param name="provincia">Provincia.</param>
    ''' <param name="nazione">Codice della nazione.</param>
    ''' <param name="telefono">Numero di telefono.</param>
    ''' <param name="fax">Numero di fax.</param>
    ''' <param name="cellulare">Numero di cellulare.</param>
    ''' <param name="email">Indirizzo di posta elettronica.</param>
    ''' <param name="nota">Nota.</param>
    ''' <param name="bic">Codice BIC (Business Identifier Code)</param>
    ''' <param name="contoCoge">Conto di collegamento con la contabilità.</param>
    ''' <param name="riferimento">Note di riferimento.</param>
    ''' <param name="ContoRiba">Conto effetti salvo buon fine.</param>
    ''' <param name="PortafoglioRiba">Conto portafoglio RI.D.</param>
    ''' <param name="ContoRibaAnticipi">Conto anticipi RI.D.</param>
    ''' <returns>True in caso di successo, altrimenti False.</returns>
    Public Function InserisciBancaAzienda(ByVal codiceBanca As String, ByVal iban As String, ByVal sia As String, ByVal descrizione As String, ByVal codiceAzienda As String, ByVal localita As String, ByVal indirizzo As String, ByVal civico As String, ByVal cap As String, ByVal provincia As String,
                                          ByVal nazione As Integer, ByVal telefono As String, ByVal fax As String, ByVal cellulare As String, ByVal email As String, ByVal nota As String, ByVal bic As String, ByVal contoCorrente As String, ByVal contoCoge As String, ByVal riferimento As String, ByVal ContoRiba As String, ByVal PortafoglioRiba As String, ByVal ContoRibaAnticipi As String, ByVal Predefinito As Boolean, ByVal GGAccreditoRiba As Integer, ByVal AutoEsitoEffetti As Boolean, ByVal CUC As String,
                                          ByVal AutoPagaSepa As Boolean, ByVal RaggruppaPagaRiba As Boolean, ByVal RaggruppaPagaSepa As Boolean, ByVal ContoAccreditoRiba As String, ByVal ContoAccreditoRibaAnticipi As String, ByVal ContoAntBon As String,
                                          ByVal ContoTransAntBon As String, ByVal PercAntBon As Decimal, ByVal RaggrAccAntBon As Boolean) As Boolean
        ' Utility is created before the Try so that the Catch block can always log.
        Utility = New TelnoVan.TelnoVan(Login)
        Dim DBsys As New OdbcConnection
        Dim DbsysTran As OdbcTransaction = Nothing
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            ' The insert and the reset of the other default banks run in one transaction, so they
            ' commit or roll back together.
            DbsysTran = DBsys.BeginTransaction
            ' The inner overload reports failure by returning False rather than throwing. The
            ' exception raised here is what sends control to the rollback.
            If Not InserisciBancaAzienda(DBsys, DbsysTran, codiceBanca, iban, sia, descrizione, codiceAzienda, localita, indirizzo, civico, cap, provincia, nazione, telefono, fax, cellulare, email, nota,
                                          bic, contoCorrente, contoCoge, riferimento, ContoRiba, PortafoglioRiba, ContoRibaAnticipi, Predefinito, GGAccreditoRiba, AutoEsitoEffetti, CUC,
                                           AutoPagaSepa, RaggruppaPagaRiba, RaggruppaPagaSepa, ContoAccreditoRiba, ContoAccreditoRibaAnticipi, ContoAntBon,
                                           ContoTransAntBon, PercAntBon, RaggrAccAntBon) Then Throw New Exception("Impossibile creare InserisciBancaAzienda")
            DbsysTran.Commit()
            DBsys.Close()
            Return True
        Catch ex As Exception
            ' DbsysTran is still Nothing when Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If Not DbsysTran Is Nothing Then DbsysTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserisce all'interno della tabella banche peg.
    ''' </summary>
    ''' <param name="DBsys">Connessione al DB di sistema.</param>
    ''' <param name="DBsysTran">Transazione nell'ambito del DB di sistema.</param>
    ''' <param name="codiceBanca">Codice della banca.</param>
    ''' <param name="iban">Iban della banca.</param>
    ''' <param name="sia">Sia della banca.</param>
    ''' <param name="descrizione">Descrizione della banca.</param>
    ''' <param name="codiceAzienda">Azienda da associare.</param>
    ''' <param name="localita">Località.</param>
    ''' <param name="indirizzo">Indirizzo.</param>
    ''' <param name="civico">Civico.</param>
    ''' <param name="cap">Codice di Avviamento Postale.</param>
    ''' <param name="provincia">Provincia.</param>
    ''' <param name="nazione">Codice della nazione.</param>
    ''' <param name="telefono">Numero di telefono.</param>
    ''' <param name="fax">Numero di fax.</param>
    ''' <param name="cellulare">Numero di cellulare.</param>
    ''' <param name="email">Indirizzo di posta elettronica.</param>
    ''' <param name="nota">Nota.</param>
    ''' <param name="bic">Codice BIC (Business Identifier Code)</param>
    ''' <param name="contoCoge">Conto di collegamento con la contabilità.</param>
    ''' <param name="riferimento">Note di riferimento.</param>
    ''' <param name="ContoRiba">Conto effetti salvo buon fine.</param>
    ''' <param name="PortafoglioRiba">Conto portafoglio RI.D.</param>
    ''' <param name="ContoRibaAnticipi">Conto anticipi RI.D.</param>
    ''' <returns>True in caso di successo, altrimenti False.</returns>
    Public Function InserisciBancaAzienda(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal codiceBanca As String, ByVal iban As String, ByVal sia As String, ByVal descrizione As String, ByVal codiceAzienda As String, ByVal localita As String, ByVal indirizzo As String, ByVal civico As String, ByVal cap As String, ByVal provincia As String,
                                           ByVal nazione As Integer, ByVal telefono As String, ByVal fax As String, ByVal cellulare As String, ByVal email As String, ByVal nota As String, ByVal bic As String, ByVal contoCorrente As String, ByVal contoCoge As String, ByVal riferimento As String, ByVal ContoRiba As String, ByVal PortafoglioRiba As String, ByVal ContoRibaAnticipi As String, ByVal Predefinito As Boolean, ByVal GGAccreditoRiba As Integer, ByVal AutoEsitoEffetti As Boolean, ByVal CUC As String,
                                           ByVal AutoPagaSepa As Boolean, ByVal RaggruppaPagaRiba As Boolean, ByVal RaggruppaPagaSepa As Boolean, ByVal ContoAccreditoRiba As String, ByVal ContoAccreditoRibaAnticipi As String, ByVal ContoAntBon As String,
                                           ByVal ContoTransAntBon As String, ByVal PercAntBon As Decimal, ByVal RaggrAccAntBon As Boolean) As Boolean
        Utility = New TelnoVan.TelnoVan(Login)
        Try
            ' The license check runs before any write. A failure is logged and reported as False,
            ' like any other error.
            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            Dim sqlstring As String = ""
            Dim myCommand As OdbcCommand = Nothing

            sqlstring = "INSERT INTO an_aziende_bank (STATO,INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,CODICEAZIENDA,CODICEBANCA,IBAN,SIA,DESCRIZIONE,LOCALITA,INDIRIZZO,CIVICO,CAP,PROVINCIA,NAZIONE,TELEFONO,FAX,CELLULARE,EMAIL,NOTA,"
            sqlstring += "BIC,CONTOCORRENTE,CONTOCOGE,RIFERIMENTO,CONTORIBA,PORTAFOGLIORIBA,CONTORIBAANTICIPI,PREDEFINITO,GGACCREDITORIBA,AUTOESITOEFFETTI,CUC,AUTOPAGASEPA,PAGRIBARAGGR,PAGSEPARAGGR,CONTOACCREDITORIBA,CONTOACCREDITORIBAANTICIPI, "
            sqlstring += "CONTOANTICIPOBON,CONTOTRANSANTBON,PERCANTBON,RAGGRACCANTBON)"
            ' STATO '', INUSE 0, USERINUSE '', PRGINUSE '' and the server timestamp are fixed
            ' values. The first two placeholders are PWUTENTE and PWPROGRAMMA.
            sqlstring += "VALUES('',0,'','',CURRENT_TIMESTAMP,?,?,"
            ' Placeholder count is 2 + 16 + 16 + 4 = 38, matching the 38 parameters added below
            ' and the column list above. Adding a column needs a new placeholder and a new
            ' parameter at the same position.
            sqlstring += "?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,"
            sqlstring += "?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,"
            sqlstring += "?,?,?,?"
            sqlstring += ")"

            ' The command is always built with DBsysTran, so this overload expects an open
            ' connection whose transaction is passed in, when one is pending.
            myCommand = New OdbcCommand(sqlstring, DBsys, DBsysTran)
            myCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            myCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' The row is stored under the codiceAzienda argument, which the default reset below
            ' also uses, while EliminaBancaAzienda works on Login.Azienda.
            myCommand.Parameters.AddWithValue("@CODICEAZIENDA", codiceAzienda & "")
            myCommand.Parameters.AddWithValue("@CODICEBANCA", codiceBanca & "")
            myCommand.Parameters.AddWithValue("@IBAN", iban & "")
            myCommand.Parameters.AddWithValue("@SIA", sia & "")
            myCommand.Parameters.AddWithValue("@DESCRIZIONE", descrizione & "")
            myCommand.Parameters.AddWithValue("@LOCALITA", localita & "")
            myCommand.Parameters.AddWithValue("@INDIRIZZO", indirizzo & "")
            myCommand.Parameters.AddWithValue("@CIVICO", civico & "")
            myCommand.Parameters.AddWithValue("@CAP", cap & "")
            myCommand.Parameters.AddWithValue("@PROVINCIA", provincia & "")
            ' NAZIONE is passed as an Integer, not concatenated with "".
            myCommand.Parameters.AddWithValue("@NAZIONE", nazione)
            myCommand.Parameters.AddWithValue("@TELEFONO", telefono & "")
            myCommand.Parameters.AddWithValue("@FAX", fax & "")
            myCommand.Parameters.AddWithValue("@CELLULARE", cellulare & "")
            myCommand.Parameters.AddWithValue("@EMAIL", email & "")
            myCommand.Parameters.AddWithValue("@NOTA", nota & "")
            myCommand.Parameters.AddWithValue("@BIC", bic & "")
            myCommand.Parameters.AddWithValue("@CONTOCORRENTE", contoCorrente & "")
            myCommand.Parameters.AddWithValue("@CONTOCOGE", contoCoge & "")
            myCommand.Parameters.AddWithValue("@RIFERIMENTO", riferimento & "")
            myCommand.Parameters.AddWithValue("@CONTORIBA", ContoRiba & "")
            myCommand.Parameters.AddWithValue("@PORTAFOGLIORIBA", PortafoglioRiba & "")
            myCommand.Parameters.AddWithValue("@CONTORIBAANTICIPI", ContoRibaAnticipi & "")
            ' Boolean flags go through Convert_BooleanToInt before binding, so the table holds
            ' numeric values for them.
            myCommand.Parameters.AddWithValue("@PREDEFINITO", Utility.Convert_BooleanToInt(Predefinito))
            myCommand.Parameters.AddWithValue("@GGACCREDITORIBA", GGAccreditoRiba)
            myCommand.Parameters.AddWithValue("@AUTOESITOEFFETTI", Utility.Convert_BooleanToInt(AutoEsitoEffetti))
            ' CUC is the only text value that is trimmed before it is stored.
            myCommand.Parameters.AddWithValue("@CUC", (CUC & "").Trim)
            myCommand.Parameters.AddWithValue("@AUTOPAGASEPA", Utility.Convert_BooleanToInt(AutoPagaSepa))
            myCommand.Parameters.AddWithValue("@PAGRIBARAGGR", Utility.Convert_BooleanToInt(RaggruppaPagaRiba))
            myCommand.Parameters.AddWithValue("@PAGSEPARAGGR", Utility.Convert_BooleanToInt(RaggruppaPagaSepa))
            myCommand.Parameters.AddWithValue("@CONTOACCREDITORIBA", ContoAccreditoRiba & "")
            myCommand.Parameters.AddWithValue("@CONTOACCREDITORIBAANTICIPI", ContoAccreditoRibaAnticipi & "")
            myCommand.Parameters.AddWithValue("@CONTOANTICIPOBON", ContoAntBon & "")
            myCommand.Parameters.AddWithValue("@CONTOTRANSANTBON", ContoTransAntBon & "")
            ' Math.Round on a Decimal defaults to rounding half to even. For example, 12.345 is
            ' stored as 12.34 and 12.355 as 12.36.
            myCommand.Parameters.AddWithValue("@PERCANTBON", Math.Round(PercAntBon, 2))
            myCommand.Parameters.AddWithValue("@RAGGRACCANTBON", Utility.Convert_BooleanToInt(RaggrAccAntBon))
            ' An insert that reports zero rows is treated as a failure, so the caller rolls back.
            If myCommand.ExecuteNonQuery <= 0 Then Throw New Exception("impossibile inserire an_aziende_bank")

            ' This runs after the insert and excludes the new code through CODICEBANCA<>?, leaving
            ' the new row as the only default among the company's rows.
            If Predefinito = True Then
                sqlstring = "UPDATE an_aziende_bank"
                sqlstring += " SET PWDATA=CURRENT_TIMESTAMP,"
                sqlstring += " PWUTENTE=?,"
                sqlstring += " PWPROGRAMMA=?,"
                sqlstring += " PREDEFINITO=0"
                ' CODICEAZIENDA=? never matches a null company, so shared rows are not reset here.
                sqlstring += " WHERE CODICEBANCA<>? AND CODICEAZIENDA=?"
                myCommand = New OdbcCommand(sqlstring, DBsys, DBsysTran)
                myCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                myCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
                myCommand.Parameters.AddWithValue("@CODICEBANCA", codiceBanca & "")
                myCommand.Parameters.AddWithValue("@CODICEAZIENDA", codiceAzienda & "")
                ' Zero rows updated is accepted, since the new bank may be the company's only one.
                ' Only a negative count is treated as an error.
                If myCommand.ExecuteNonQuery < 0 Then Throw New Exception("Er_Modify_Predefinito")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina un record all'interno della tabella banche.
    ''' </summary>
    ''' <param name="CodiceBanca">Codice della banca da eliminare.</param>
    ''' <returns>True se l'eliminazione è andata a buon fine, altrimenti False.</returns>
    Public Function EliminaBancaAzienda(ByVal CodiceBanca As String) As Boolean
        ' Utility is created before the Try so that the Catch block can log.
        Utility = New TelnoVan.TelnoVan(Login)
        Dim DBsys As New OdbcConnection
        Dim DbsysTran As OdbcTransaction = Nothing
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            ' The delete runs inside its own transaction and is committed only when the inner
            ' overload returns True.
            DbsysTran = DBsys.BeginTransaction
            If Not EliminaBancaAzienda(DBsys, DbsysTran, CodiceBanca) Then Throw New Exception("Impossibile creare EliminaBancaAzienda")
            DbsysTran.Commit()
            DBsys.Close()
            Return True
        Catch ex As Exception
            ' DbsysTran is still Nothing when Open or BeginTransaction failed.
            If Not DbsysTran Is Nothing Then DbsysTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Elimina un record all'interno della tabella banche.
    ''' </summary>
    ''' <param name="DBsys">Connessione al DB di sistema.</param>
    ''' <param name="DBsysTran">Transazione nell'ambito del DB di sistema.</param>
    ''' <param name="CodiceBanca">Codice della banca da eliminare.</param>
    ''' <returns>True se l'eliminazione è andata a buon fine, altrimenti False.</returns>
    Private Function EliminaBancaAzienda(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal CodiceBanca As String) As Boolean
        Utility = New TelnoVan.TelnoVan(Login)
        Try

            ' The delete is limited to the current company, so a bank stored under another company
            ' code, or shared with an empty code, is not removed.
            Dim sqlString2 As String = "DELETE FROM  an_aziende_bank WHERE CODICEBANCA =? AND CODICEAZIENDA=?"
            Dim myCommand2 As OdbcCommand = New OdbcCommand(sqlString2, DBsys, DBsysTran)
            myCommand2.Parameters.AddWithValue("@CODICEBANCA", CodiceBanca & "")
            myCommand2.Parameters.AddWithValue("@CODICEAZIENDA", Login.Azienda & "")
            ' Deleting zero rows counts as failure, so a code that does not exist for
            ' Login.Azienda makes the wrapper roll back and return False.
            If myCommand2.ExecuteNonQuery <= 0 Then Throw New Exception("impossibile inserire an_aziende_bank")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Modifica un record all'interno della tabella banche.
    ''' </summary>
    ''' <param name="codicebanca">Codice della banca.</param>
    ''' <param name="descrizione">Descrizione della banca.</param>
    ''' <param name="iban">Iban della banca.</param>
    ''' <param name="sia">Sia della banca.</param>
    ''' <param name="bic">Codice BIC (Business Identifier Code)</param>
    ''' <param name="contocoge">Conto di collegamento con la contabilità.</param>
    ''' <param name="riferimento">Note di riferimento.</param>
    ''' <param name="indirizzo">Indirizzo.</param>
    ''' <param name="civico">Civico.</param>
    ''' <param name="localita">Località.</param>
    ''' <param name="cap">Codice di Avviamento Postale.</param>
    ''' <param name="provincia">Provincia.</param>
    ''' <param name="nazione">Codice della nazione.</param>
    ''' <returns>True se la modifica è andata a buon fine, altrimenti False.</returns>
    Public Function ModificaBancaAzienda(ByVal codicebanca As String, ByVal descrizione As String, ByVal iban As String, ByVal contocorrente As String, ByVal sia As String, ByVal bic As String, ByVal contocoge As String, ByVal riferimento As String, ByVal indirizzo As String, ByVal civico As String, ByVal localita As String, ByVal cap As String, ByVal provincia As String,
                                         ByVal nazione As Integer, ByVal ContoRiba As String, ByVal PortafoglioRiba As String, ByVal ContoRibaAnticipi As String, ByVal Predefinito As Boolean, ByVal GGAccreditoRiba As Integer, ByVal AutoEsitoEffetti As Boolean, ByVal CUC As String, ByVal AutoPagaSepa As Boolean, ByVal RaggruppaPagaRiba As Boolean, ByVal Note As String,
                                         ByVal RaggruppaPagaSepa As Boolean, ByVal ContoAccreditoRiba As String, ByVal ContoAccreditoRibaAnticipi As String, ByVal ContoAntBon As String, ByVal ContoTransAntBon As String,
                                         ByVal PercAntBon As Decimal, ByVal RaggrAccAntBon As Boolean) As Boolean
        ' Utility is created before the Try so that the Catch block can log.
        Utility = New TelnoVan.TelnoVan(Login)
        Dim DBsys As New OdbcConnection
        Dim DbsysTran As OdbcTransaction = Nothing
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            DbsysTran = DBsys.BeginTransaction
            ' Arguments are positional, and Note sits between RaggruppaPagaRiba and
            ' RaggruppaPagaSepa, unlike in InserisciBancaAzienda. Keep this order in step with the
            ' overload's signature.
            If Not ModificaBancaAzienda(DBsys, DbsysTran, codicebanca, descrizione, iban, contocorrente, sia, bic, contocoge, riferimento, indirizzo, civico, localita, cap, provincia, nazione,
                                         ContoRiba, PortafoglioRiba, ContoRibaAnticipi, Predefinito, GGAccreditoRiba, AutoEsitoEffetti, CUC, AutoPagaSepa, RaggruppaPagaRiba, Note, RaggruppaPagaSepa, ContoAccreditoRiba, ContoAccreditoRibaAnticipi,
                                         ContoAntBon, ContoTransAntBon, PercAntBon, RaggrAccAntBon) Then Throw New Exception("Impossibile creare ModificaBancheAzienda")
            ' Committed only when the inner overload returns True. Otherwise the exception above
            ' leads to the rollback.
            DbsysTran.Commit()
            DBsys.Close()
            Return True
        Catch ex As Exception
            If Not DbsysTran Is Nothing Then DbsysTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function
#End Region

End Class
