' Reads, writes and derives the reference data attached to a sales invoice row in
' dt_fatven_rows_ref: code, description, labels and additional description. It also looks up the
' standard sales account of an expense item. Most operations come as overload families. A
' self-contained wrapper opens its own connection from Login.DBAziendaString, and for writes also
' opens a transaction that it commits or rolls back. A second overload works on a connection the
' caller already opened. A core overload takes both connection and transaction and runs the SQL.
' Errors are logged with Utility.LogRecord and returned as "", Nothing or False rather than
' rethrown, and the wrappers turn a False from the core into an exception so that the Catch rolls
' back. CalcolaReferenzeRiga resolves the entity by code, then takes the reference either from a
' linked DDT row or from the first product reference computed for the customer, and inserts it
' together with the qualifying notes.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniFattureVendita

    ''' <summary>
    ''' Opens a dedicated connection and calls the core overload with no transaction. Any failure,
    ''' including a failed Open, is logged and yields "", so callers cannot tell "no account" from
    ''' "error".
    ''' </summary>
    Public Function CalcolaContoVoceDiSpesaRigaFatturaSoloValore(ByVal VoceDiSpesa As String) As String

        Dim DBData As New Odbc.OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString

            DBData.Open()

            Dim Risultato As String

            ' Passing Nothing as the transaction makes the command run outside any transaction on
            ' this private connection.
            Risultato = CalcolaContoVoceDiSpesaRigaFatturaSoloValore(DBData, Nothing, VoceDiSpesa)

            ' Closing here covers the success path; the Finally block releases the connection when
            ' an exception skipped this line.
            DBData.Close()

            Return Risultato

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return ""

        Finally

            ' Runs on both success and failure, so the connection never outlives the call.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()

        End Try

    End Function

    ''' <summary>
    ''' For callers that already hold an open connection with no pending transaction; the connection
    ''' stays open and remains the caller's to close.
    ''' </summary>
    Public Function CalcolaContoVoceDiSpesaRigaFatturaSoloValore(ByRef DBData As Odbc.OdbcConnection, ByVal VoceDiSpesa As String) As String

        Try

            Return CalcolaContoVoceDiSpesaRigaFatturaSoloValore(DBData, Nothing, VoceDiSpesa)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Core lookup: returns CONTOSTANDARDVENDITE of the expense item whose CODICE matches. It
    ''' returns "" when no row matches, when the column is NULL, or when the query throws.
    ''' </summary>
    Public Function CalcolaContoVoceDiSpesaRigaFatturaSoloValore(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal VoceDiSpesa As String) As String

        Try

            Dim MyReturn As String

            MyReturn = ""

            Dim SQLString As String

            ' Rows with DITTA equal to the current company, empty or NULL all match. With no ORDER
            ' BY, if several rows qualify, ExecuteScalar returns the first column of whichever row
            ' the database returns first.
            SQLString = "SELECT CONTOSTANDARDVENDITE FROM an_vocidispesa WHERE (DITTA='' OR DITTA='" & Login.Azienda & "' OR DITTA IS NULL)"
            SQLString = SQLString & " AND CODICE=?"

            Dim CMD As New Odbc.OdbcCommand(SQLString, DBData, DBDataTran)
            ' ODBC binds parameters by position to the ? marker, so the name "@CODICE" plays no
            ' part in matching. A Nothing code is sent as "".
            CMD.Parameters.AddWithValue("@CODICE", If(VoceDiSpesa, ""))

            Dim ris As Object

            ris = CMD.ExecuteScalar()
            ' ExecuteScalar gives Nothing when no row comes back and DBNull.Value when the column
            ' is NULL; both cases leave MyReturn at "".
            If ris Is DBNull.Value = False AndAlso ris Is Nothing = False Then
                ' The Object is converted to String on assignment; a value that cannot convert
                ' throws and ends in the Catch, returning "".
                MyReturn = ris
            End If

            Return MyReturn

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Riempe la stuttura della reference riga
    ''' </summary>
    ''' <param name="RigheDati"></param>
    ''' <returns></returns>
    Private Function RiempiStrutturaReferenzaRiga(ByVal RigheDati As IEnumerator) As ReferenzaRiga

        Try

            ' Maps the DataRow the enumerator currently points at onto a new ReferenzaRiga. The
            ' caller must already have called MoveNext successfully, otherwise Current throws and
            ' Nothing is returned.
            Dim MyReturn As New ReferenzaRiga

            ' Current is typed Object, so ("CHIAVE") is resolved at runtime against the DataRow
            ' column indexer. A missing column, or a value that cannot convert to the target
            ' field, throws and turns the whole result into Nothing.
            MyReturn.Chiave = RigheDati.Current("CHIAVE")
            MyReturn.ChiaveFattura = RigheDati.Current("CHIAVEFATTURA")
            MyReturn.ChiaveRigaFattura = RigheDati.Current("CHIAVERIGAFATTURA")
            MyReturn.CodiceReferenza = RigheDati.Current("CODEREFPROD")
            MyReturn.DescrizioneReferenza = RigheDati.Current("DESCREFPROD")
            MyReturn.Etichette = RigheDati.Current("ETICHETTE")
            MyReturn.DescrizioneAggiuntiva = RigheDati.Current("DESCRIZIONEAGGIUNTIVA")

            Return MyReturn

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Self-contained read on a private connection. It returns Nothing on error, and returns the
    ''' unfilled instance built by the core overload when the invoice row has no reference.
    ''' </summary>
    Public Function RecuperaReferenzaRiga(ByVal ChiaveRigaFattura As Integer) As ReferenzaRiga

        Dim DBData As New Odbc.OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString

            DBData.Open()

            Dim Risultato As ReferenzaRiga

            Risultato = RecuperaReferenzaRiga(DBData, Nothing, ChiaveRigaFattura)

            DBData.Close()

            Return Risultato

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        Finally

            If DBData.State <> ConnectionState.Closed Then DBData.Close()

        End Try

    End Function

    ''' <summary>
    ''' Recupera le informazioni inerenti la referenza 
    ''' se e gia stato selezionato un elemento per quella riga
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="ChiaveRigaFattura"></param>
    ''' <returns></returns>
    Public Function RecuperaReferenzaRiga(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveRigaFattura As Integer) As ReferenzaRiga

        Try

            ' Delegates with no transaction; the connection must already be open and must not have
            ' a pending transaction.
            Return RecuperaReferenzaRiga(DBdata, Nothing, ChiaveRigaFattura)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Recupera le informazioni inerenti la referenza 
    ''' se e gia stato selezionato un elemento per quella riga
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="ChiaveRigaFattura"></param>
    ''' <returns></returns>
    Public Function RecuperaReferenzaRiga(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRigaFattura As Integer) As ReferenzaRiga

        Try

            ' Starting from a new instance means a query with no rows returns an object whose
            ' fields keep their defaults, not Nothing.
            Dim MyReturn As New ReferenzaRiga

            Dim strSQL As String

            ' ChiaveRigaFattura is an Integer, so the concatenation produces a bare numeric
            ' literal. Example: 125 gives "...AND CHIAVERIGAFATTURA=125". The company filter is
            ' the same as in the expense-item lookup.
            strSQL = "SELECT * FROM dt_fatven_rows_ref WHERE (DITTA='" & Login.Azienda & "' OR DITTA='' OR DITTA IS NULL) AND CHIAVERIGAFATTURA=" & ChiaveRigaFattura

            Dim sqlCMD As Odbc.OdbcCommand = Nothing

            ' A command on a connection with an open transaction must be given that transaction or
            ' it fails on execution, so the three-argument constructor is used whenever one is
            ' supplied.
            If DBdataTran Is Nothing Then
                sqlCMD = New Odbc.OdbcCommand(strSQL, DBdata)
            Else
                sqlCMD = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            End If

            Dim sqlDA As New Odbc.OdbcDataAdapter(sqlCMD)

            Dim sqlDT As New DataTable

            Dim sqlDR As IEnumerator

            ' Fill loads every matching row into the DataTable before iteration starts; an open
            ' connection is left open.
            sqlDA.Fill(sqlDT)

            sqlDR = sqlDT.Rows.GetEnumerator

            ' Each row overwrites MyReturn, so when several references exist for the same invoice
            ' row, the last one in result order is returned. If a row fails to map, MyReturn
            ' becomes Nothing for that pass.
            While sqlDR.MoveNext

                MyReturn = RiempiStrutturaReferenzaRiga(sqlDR)

            End While

            Return MyReturn

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Inserts a single reference row inside its own transaction on a private connection. It
    ''' returns True only after the commit.
    ''' </summary>
    Public Function InserisciReferenzaRiga(ByVal ChiaveFattura As Integer, ByVal ChiaveRigaFattura As Integer, ByVal Codice As String, ByVal Descrizione As String, ByVal Etichette As String, ByVal DescrizioneAggiuntiva As String) As Boolean

        Dim DBdata As New Odbc.OdbcConnection

        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()

            DBDataTran = DBdata.BeginTransaction()

            ' The core reports failure as False rather than throwing, so the False is raised here
            ' to reach the rollback in the Catch.
            If InserisciReferenzaRiga(DBdata, DBDataTran, ChiaveFattura, ChiaveRigaFattura, Codice, Descrizione, Etichette, DescrizioneAggiuntiva) = False Then Throw New Exception("er_InserisciReferenzaRiga")

            DBDataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception

            ' DBDataTran is non-Nothing only once BeginTransaction has succeeded, so a failed Open
            ' skips the rollback.
            If DBDataTran Is Nothing = False Then DBDataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally

            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try

    End Function

    ''' <summary>
    ''' Inserisce reference riga
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="ChiaveRigaFattura"></param>
    ''' <returns></returns>
    Public Function InserisciReferenzaRiga(ByRef DBdata As Odbc.OdbcConnection, _
                                           ByRef DBdataTran As Odbc.OdbcTransaction, _
                                           ByVal ChiaveFattura As Integer, _
                                           ByVal ChiaveRigaFattura As Integer, _
                                           ByVal Codice As String, _
                                           ByVal Descrizione As String, _
                                           ByVal Etichette As String, _
                                           ByVal DescrizioneAggiuntiva As String) As Boolean

        Try

            Dim SQLString As String

            ' CHIAVE is not in the column list, so its value comes from the database side. INUSE,
            ' USERINUSE and PRGINUSE get 0, '' and '', and STATO gets ''.
            SQLString = "INSERT INTO dt_fatven_rows_ref (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVEFATTURA,CHIAVERIGAFATTURA,CODEREFPROD,DESCREFPROD,ETICHETTE,DESCRIZIONEAGGIUNTIVA)"
            SQLString = SQLString & " VALUES(0,'','',"
            ' PWDATA takes the database clock; PWUTENTE and PWPROGRAMMA come from the current
            ' login and tab application.
            SQLString = SQLString & "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            SQLString = SQLString & "'" & Login.Azienda & "','',"
            ' Both invoice keys are Integers and are written as unquoted numeric literals.
            SQLString = SQLString & ChiaveFattura & ","
            SQLString = SQLString & ChiaveRigaFattura & ","
            ' Each of the four texts passes through Utility.ValidateString with MatchType.Stringa
            ' before being wrapped in single quotes.
            SQLString = SQLString & "'" & Utility.ValidateString(Codice, MatchType.Stringa) & "',"
            SQLString = SQLString & "'" & Utility.ValidateString(Descrizione, MatchType.Stringa) & "',"
            SQLString = SQLString & "'" & Utility.ValidateString(Etichette, MatchType.Stringa) & "',"
            SQLString = SQLString & "'" & Utility.ValidateString(DescrizioneAggiuntiva, MatchType.Stringa) & "'"
            SQLString = SQLString & ")"

            Dim CMD As New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)

            Dim Righe = CMD.ExecuteNonQuery()
            ' Exactly one affected row counts as success; any other count throws, so the caller's
            ' transaction is rolled back.
            If Righe <> 1 Then Throw New Exception("er_InserisciReferenzeRiga_" & ChiaveRigaFattura)

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Updates one reference, identified by its own CHIAVE, inside a private connection and
    ''' transaction; returns False after a rollback on any failure.
    ''' </summary>
    Public Function ModificaReferenzaRiga(ByVal ChiaveReferenza As Integer, ByVal Codice As String, ByVal Descrizione As String, ByVal Etichette As String, ByVal DescrizioneAggiuntiva As String) As Boolean

        Dim DBdata As New Odbc.OdbcConnection

        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()

            DBDataTran = DBdata.BeginTransaction()

            ' Converts the core's False into an exception so the Catch performs the rollback.
            If ModificaReferenzaRiga(DBdata, DBDataTran, ChiaveReferenza, Codice, Descrizione, Etichette, DescrizioneAggiuntiva) = False Then Throw New Exception("er_ModificaReferenzaRiga")

            DBDataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception

            If DBDataTran Is Nothing = False Then DBDataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally

            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try

    End Function

    ''' <summary>
    ''' Modifica la referenza elencata in base alla sua chiave
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="ChiaveReferenza"></param>
    ''' <param name="Codice"></param>
    ''' <param name="Descrizione"></param>
    ''' <param name="Etichette"></param>
    ''' <param name="DescrizioneAggiuntiva"></param>
    ''' <returns></returns>
    Public Function ModificaReferenzaRiga(ByRef DBdata As Odbc.OdbcConnection, _
                                          ByRef DBdataTran As Odbc.OdbcTransaction, _
                                          ByVal ChiaveReferenza As Integer, _
                                          ByVal Codice As String, _
                                          ByVal Descrizione As String, _
                                          ByVal Etichette As String, _
                                          ByVal DescrizioneAggiuntiva As String) As Boolean

        Try

            Dim SQLString As String

            ' Only the audit columns and the four text columns are rewritten; DITTA, STATO and
            ' both invoice keys keep their stored values.
            SQLString = "UPDATE dt_fatven_rows_ref SET"
            SQLString = SQLString & " PWDATA=CURRENT_TIMESTAMP,"
            SQLString = SQLString & " PWUTENTE='" & Login.Utente & "',"
            SQLString = SQLString & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            SQLString = SQLString & " CODEREFPROD='" & Utility.ValidateString(Codice, MatchType.Stringa) & "',"
            SQLString = SQLString & " DESCREFPROD='" & Utility.ValidateString(Descrizione, MatchType.Stringa) & "',"
            SQLString = SQLString & " ETICHETTE= '" & Utility.ValidateString(Etichette, MatchType.Stringa) & "',"
            SQLString = SQLString & " DESCRIZIONEAGGIUNTIVA= '" & Utility.ValidateString(DescrizioneAggiuntiva, MatchType.Stringa) & "'"
            ' The row is chosen by CHIAVE alone, with no DITTA condition, unlike the reads in this
            ' class.
            SQLString = SQLString & " WHERE CHIAVE=" & ChiaveReferenza

            Dim CMD As New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)

            Dim Righe = CMD.ExecuteNonQuery()
            ' Zero rows (unknown key) and more than one row are both failures, so the surrounding
            ' transaction is rolled back.
            If Righe <> 1 Then Throw New Exception("er_ModificaReferenzeRiga_" & ChiaveReferenza)

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Self-contained entry point: it opens a connection and a transaction, runs the full reference
    ''' calculation, and commits only if every insert succeeded.
    ''' </summary>
    Public Function CalcolaReferenzeRiga(ByVal CodiceProdotto As String, ByVal ChiaveFattura As Integer, ByVal ChiaveRigaFattura As Integer, ByVal CodiceElemento As String, ByVal DataValidita As Integer, ByVal chiaveRigaDDTVen As Integer) As Boolean

        Dim DBdata As New Odbc.OdbcConnection

        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()

            DBDataTran = DBdata.BeginTransaction()

            ' A False from the calculation is raised so that all reference and note inserts of
            ' this row are rolled back together.
            If CalcolaReferenzeRiga(DBdata, DBDataTran, CodiceProdotto, ChiaveFattura, ChiaveRigaFattura, CodiceElemento, DataValidita, chiaveRigaDDTVen) = False Then Throw New Exception("er_CalcolaReferenzeRiga")

            DBDataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception

            If DBDataTran Is Nothing = False Then DBDataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally

            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try

    End Function

    ''' <summary>
    ''' Calcola le reference per la riga
    ''' </summary>
    ''' <param name="CodiceProdotto"></param>
    ''' <param name="DBdata"></param>
    ''' <param name="ChiaveRigaFattura"></param>
    ''' <param name="chiaveRigaDDTVen"></param>
    ''' <returns></returns>
    Public Function CalcolaReferenzeRiga(ByRef DBdata As Odbc.OdbcConnection, _
                                         ByVal CodiceProdotto As String, _
                                         ByVal ChiaveFattura As Integer, _
                                         ByVal ChiaveRigaFattura As Integer, _
                                         ByVal CodiceElemento As String, _
                                         ByVal DataValidita As Integer, _
                                         ByVal chiaveRigaDDTVen As Integer) As Boolean

        ' Starts its own transaction on the caller's open connection. If that connection already
        ' has a pending transaction, BeginTransaction throws and the method returns False.
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBDataTran = DBdata.BeginTransaction()

            If CalcolaReferenzeRiga(DBdata, DBDataTran, CodiceProdotto, ChiaveFattura, ChiaveRigaFattura, CodiceElemento, DataValidita, chiaveRigaDDTVen) = False Then Throw New Exception("er_CalcolaReferenzeRiga")

            ' Commits only this call's work; the connection stays open for the caller.
            DBDataTran.Commit()

            Return True

        Catch ex As Exception

            If DBDataTran Is Nothing = False Then DBDataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Calcola le reference per la riga
    ''' </summary>
    ''' <param name="CodiceProdotto"></param>
    ''' <param name="DBdata"></param>
    ''' <param name="ChiaveRigaFattura"></param>
    ''' <param name="chiaveRigaDDTVen"></param>
    ''' <returns></returns>
    Public Function CalcolaReferenzeRiga(ByRef DBdata As Odbc.OdbcConnection, _
                                         ByRef DBdataTran As Odbc.OdbcTransaction, _
                                         ByVal CodiceProdotto As String, _
                                         ByVal ChiaveFattura As Integer, _
                                         ByVal ChiaveRigaFattura As Integer, _
                                         ByVal CodiceElemento As String, _
                                         ByVal DataValidita As Integer, _
                                         ByVal chiaveRigaDDTVen As Integer) As Boolean

        Try

            ' The entity helper is built on the same Login, so it works within the same company
            ' context.
            Dim Funzioni = New FunzioniElementi(Login)

            ' Loads the entity master record for CodiceElemento on the caller's connection and
            ' transaction, without fetching addresses; the five False flags are passed as they
            ' stand.
            Dim objEntita As FunzioniElementi.AnagraficaElementi = Funzioni.PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            ' An empty or missing Codice on the loaded record is treated as "entity not found" and
            ' aborts before anything is written.
            If (objEntita.Codice Is Nothing OrElse objEntita.Codice.Trim = "") Then Throw New Exception("er_objEnti_" & CodiceElemento)

            ' Hands the resolved entity to the overload that does the inserts; its False is raised
            ' so the caller can roll back.
            If CalcolaReferenzeRiga(DBdata, DBdataTran, CodiceProdotto, ChiaveFattura, ChiaveRigaFattura, objEntita, DataValidita, chiaveRigaDDTVen) = False Then Throw New Exception("er_calcRef_" & ChiaveRigaFattura)

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Esegue il calcolo delle reference della riga
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="CodiceProdotto"></param>
    ''' <param name="ChiaveRigaFattura"></param>
    ''' <param name="objEntita"></param>
    ''' <param name="chiaveRigaDDTVen"></param>
    ''' <returns></returns>
    Public Function CalcolaReferenzeRiga(ByRef DBdata As Odbc.OdbcConnection, _
                                         ByRef DBdataTran As Odbc.OdbcTransaction, _
                                         ByVal CodiceProdotto As String, _
                                         ByVal ChiaveFattura As Integer, _
                                         ByVal ChiaveRigaFattura As Integer, _
                                         ByVal objEntita As FunzioniElementi.AnagraficaElementi, _
                                         ByVal DataValidita As Integer, _
                                         ByVal chiaveRigaDDTVen As Integer) As Boolean

        Try
            ' Product helper used both to compute the customer references and to read their notes.
            Dim Funzioni As New FunzioniProdotti(Login)


            ' These four values stay "" unless a linked DDT row supplies a reference, and
            ' CodiceReferenza being "" decides which branch runs below.
            Dim CodiceReferenza As String = ""
            Dim DescrizioneReferenza As String = ""
            Dim Etichette As String = ""
            Dim DescrizioneAggiuntiva As String = ""
            'se c'e' una chiave recupero le reference
            If chiaveRigaDDTVen > 0 Then
                ' A key of zero or less means there is no originating DDT row, so the DDT lookup
                ' is skipped entirely.
                Dim FunzioniDDT As New FunzioniDDTVendita(Login)
                ' Reads the reference already stored on the DDT row through the same connection
                ' and transaction; a found row is recognised by Chiave > 0.
                Dim ReferenzaDDT = FunzioniDDT.RecuperaReferenzaRiga(DBdata, DBdataTran, chiaveRigaDDTVen)
                'se ho trovato la chiave nella VendIta estrapolo i dati
                If ReferenzaDDT.Chiave > 0 Then
                    CodiceReferenza = ReferenzaDDT.CodiceReferenza
                    DescrizioneReferenza = ReferenzaDDT.DescrizioneReferenza
                    Etichette = ReferenzaDDT.Etichette
                    DescrizioneAggiuntiva = ReferenzaDDT.DescrizioneAggiuntiva
                End If
            End If


            'se la reference non e vuota parto sempre dalla cliente di  Vendita
            If CodiceReferenza <> "" Then
                ' DDT branch: the reference text copied from the DDT row is inserted unchanged,
                ' and product references are consulted only for their notes.
                If InserisciReferenzaRiga(DBdata, DBdataTran, ChiaveFattura, ChiaveRigaFattura, CodiceReferenza, DescrizioneReferenza, Etichette, DescrizioneAggiuntiva) = False Then Throw New Exception("Er_CalcolaReferenzeRiga_" & ChiaveRigaFattura)
                ' Computes the customer-type product references valid at DataValidita for this
                ' product and entity.
                Dim rowsdata = Funzioni.CalcolaReferenza(DBdata, DBdataTran, CodiceProdotto, objEntita, FunzioniProdotti.TipoReferenza.Cliente, DataValidita)
                For Each Dr As FunzioniProdotti.ReferenzaProdotto In rowsdata
                    'prendo la lista delle note
                    Dim rowsNoteReference = Funzioni.RecuperaListaNoteReferenza(DBdata, DBdataTran, Dr.Chiave)
                    ' Nothing means note retrieval failed and aborts the calculation, while an
                    ' empty list just inserts no notes.
                    If rowsNoteReference Is Nothing Then Throw New Exception("er_RecuperaListaNoteReferenza_" & Dr.Chiave)
                    'se ci sono note scorro per inserirle 
                    For Each nota As FunzioniProdotti.NoteReferenzaProdotto In rowsNoteReference
                        ' A note is copied only if it is set to carry onto sales invoices and set
                        ' to Nessuno for offers, orders and DDTs. Example: invoices=Tutti,
                        ' DDT=Nessuno inserts the note; invoices=Tutti with any DDT setting other
                        ' than Nessuno skips it.
                        If nota.RiportaSuFattureVendita <> TipoRiportoNota.Nessuno AndAlso nota.RiportaSuOffertaVendita = TipoRiportoNota.Nessuno AndAlso nota.RiportaSuOrdineVendita = TipoRiportoNota.Nessuno AndAlso nota.RiportaSuDDTVendita = TipoRiportoNota.Nessuno Then
                            ' The last argument is True only when the invoice setting equals
                            ' TipoRiportoNota.Tutti.
                            If InserisciNotaRigaFattura(DBdata, DBdataTran, ChiaveRigaFattura, ChiaveFattura, nota.Nota, nota.TipoNota, nota.RiportaSuFattureVendita = TipoRiportoNota.Tutti) = False Then Throw New Exception("er_InserisciNotaRigaFattura_" & nota.Chiave)
                        End If
                    Next
                    'esco del ciclo e proseguo , sia che abbia trovato una reference sia che non ce n'e
                    Exit For
                Next
            Else
                ' No DDT reference: the same customer reference calculation runs, and its first
                ' result provides both the reference text and the notes.
                Dim rowsdata = Funzioni.CalcolaReferenza(DBdata, DBdataTran, CodiceProdotto, objEntita, FunzioniProdotti.TipoReferenza.Cliente, DataValidita)
                For Each Dr As FunzioniProdotti.ReferenzaProdotto In rowsdata
                    ' Inserts the computed reference values for this invoice row; a failed insert
                    ' aborts the whole calculation.
                    If InserisciReferenzaRiga(DBdata, DBdataTran, ChiaveFattura, ChiaveRigaFattura, Dr.CodiceReferenzaProdotto, Dr.DescrizioneReferenzaProdotto, Dr.Etichette, Dr.DescrizioneAggiuntiva) = False Then Throw New Exception("Er_CalcolaReferenzeRiga_" & ChiaveRigaFattura)
                    'prendo la lista delle note
                    Dim rowsNoteReference = Funzioni.RecuperaListaNoteReferenza(DBdata, DBdataTran, Dr.Chiave)
                    If rowsNoteReference Is Nothing Then Throw New Exception("er_RecuperaListaNoteReferenza_" & Dr.Chiave)
                    'se ci sono note scorro per inserirle 
                    For Each nota As FunzioniProdotti.NoteReferenzaProdotto In rowsNoteReference
                        With nota
                            ' The enum is tested as a Boolean, so any non-zero value passes.
                            ' Unlike the DDT branch, the offer, order and DDT settings are not
                            ' checked here.
                            If .RiportaSuFattureVendita Then
                                If InserisciNotaRigaFattura(DBdata, DBdataTran, ChiaveRigaFattura, ChiaveFattura, .Nota, .TipoNota, .RiportaSuFattureVendita = TipoRiportoNota.Tutti) = False Then Throw New Exception("er_InserisciNotaRigaFattura_" & .Chiave)
                            End If
                        End With
                    Next
                    'esco del ciclo e proseguo , sia che abbia trovato una reference sia che non ce n'e
                    Exit For
                Next

            End If


            ' An empty reference list also reaches this point, so True can mean that nothing was
            ' inserted.
            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Deletes every reference of one invoice row inside a private connection and transaction;
    ''' returns False after a rollback on failure.
    ''' </summary>
    Public Function EliminaReferenzeRiga(ByVal ChiaveRigaFattura As Integer) As Boolean

        Dim DBdata As New Odbc.OdbcConnection

        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()

            DBDataTran = DBdata.BeginTransaction()

            ' The core's False is raised so that the Catch rolls back.
            If EliminaReferenzeRiga(DBdata, DBDataTran, ChiaveRigaFattura) = False Then Throw New Exception("er_EliminaReferenzeRiga")

            DBDataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception

            If DBDataTran Is Nothing = False Then DBDataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally

            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try

    End Function

    ''' <summary>
    ''' Elimina reference riga
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="ChiaveRigaFattura"></param>
    ''' <returns></returns>
    Public Function EliminaReferenzeRiga(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveRigaFattura As Integer) As Boolean

        ' Uses a new transaction on the caller's open connection; a pending transaction there
        ' makes BeginTransaction throw and the result False.
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBDataTran = DBdata.BeginTransaction()

            If EliminaReferenzeRiga(DBdata, DBDataTran, ChiaveRigaFattura) = False Then Throw New Exception("er_EliminaReferenzeRiga")

            DBDataTran.Commit()

            Return True

        Catch ex As Exception

            If DBDataTran Is Nothing = False Then DBDataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Elimina reference riga
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="ChiaveRigaFattura"></param>
    ''' <returns></returns>
    Public Function EliminaReferenzeRiga(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRigaFattura As Integer) As Boolean

        Try

            Dim Campi As New Collections.Specialized.StringCollection

            ' A single condition string built from the row key. Example: key 125 gives
            ' "CHIAVERIGAFATTURA=125". No DITTA condition is added.
            Campi.Add("CHIAVERIGAFATTURA=" & ChiaveRigaFattura)

            ' Only a negative result from Utility.DeleteRecord counts as failure, so deleting zero
            ' rows (an invoice row without references) still returns True.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_fatven_rows_ref", Campi, True) < 0 Then Throw New Exception("er_EliminaReferenzeRiga_" & ChiaveRigaFattura)

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Elimina referenza riga
    ''' </summary>
    ''' <param name="ChiaveReferenza"></param>
    ''' <returns></returns>
    Public Function EliminaReferenzaRiga(ByVal ChiaveReferenza As Integer) As Boolean

        ' Removes a single reference by its own CHIAVE, delegating to the overload that takes a
        ' connection and a transaction, within a private connection it opens and closes.
        Dim DBdata As New Odbc.OdbcConnection

        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()

            DBDataTran = DBdata.BeginTransaction()

            ' A False from the delegated delete is raised so the Catch rolls the transaction back.
            If EliminaReferenzaRiga(DBdata, DBDataTran, ChiaveReferenza) = False Then Throw New Exception("er_EliminaReferenzaRiga")

            DBDataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception

            If DBDataTran Is Nothing = False Then DBDataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally

            ' Releases the private connection whether the delete committed or was rolled back.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try

    End Function


End Class
