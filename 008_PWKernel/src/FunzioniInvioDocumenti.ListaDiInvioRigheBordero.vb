' Groups the ODBC database routines of this partial class for communication documents, send lists
' and their filters, document locking on dt_arch and the carrier bordero rows. Each public
' overload without a connection opens one from Login.DBAziendaString and starts a transaction. It
' then calls the overload that takes the connection and transaction, commits when that returns
' True, and otherwise rolls back. The inner overloads log every exception through
' Utility.LogRecord and report failure only through their return value, so callers must test it
' instead of catching. In the Boolean and Integer functions, Return Nothing gives False or 0.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniInvioDocumenti


#Region "Generazione comunicazioni in PdfScad"
    '------------------------------------------------------------------------------------------------------------
    ' Funzione creazione documento comunicazioni 
    '------------------------------------------------------------------------------------------------------------
    Public Function GeneraComunicazioni_CreaDocumentoComunicazione(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ByVal FunzioniDocumentale As FunzioniDocumentale, ByVal Comunicazione As Comunicazione, ByVal Intestatario As String, ByVal Mime As String) As Boolean
        ' The steps run in order: look up an existing document, write the text file, save the
        ' document only if none was found, set its search filters, then queue it in the transit
        ' area. A failure at any step throws, is logged, and makes the method return False. It
        ' never commits or rolls back, so the caller's transaction decides what is kept.
        Try
            '1) Verifica se è già stato creato il documento relativo alla comunicazione
            Dim CodiceDocumentoGenerato As Integer = GeneraComunicazioni_ControllaSeDocumentoComunicazioneGiaCreato(DBData, DBDataTran, Comunicazione.Tipologia, Comunicazione.Codice, Intestatario, Comunicazione.Codice)
            ' For Codice 42 and Intestatario "C001", the name is COM_42_C001_ followed by the
            ' current date and time and then .txt.
            Dim NomeFile As String = "COM_" & Comunicazione.Codice & "_" & Intestatario & "_" & System.DateTime.Now.ToString("yyyyMMdd_hhmmss") & ".txt"
            Dim PercorsoTemp As String = Utility.CreatePath(TypePath.GENERIC, "GENERIC", "", "", 0, "")
            Dim PercorsoFileCompleto As String = PercorsoTemp & NomeFile
            ' FileMode.Create overwrites a file with the same name. The file is written even when
            ' the lookup already found a document, and in that case it is not saved again.
            Dim streamFile As New System.IO.FileStream(PercorsoFileCompleto, System.IO.FileMode.Create, System.IO.FileAccess.Write)
            Dim streamWriter As New System.IO.StreamWriter(streamFile, System.Text.Encoding.ASCII)
            streamWriter.WriteLine("COMUNICAZIONE  " & Comunicazione.Codice & " PER " & Intestatario)
            streamWriter.Close()
            streamFile.Close()
            'Se il documento relativo alla comunicazione non è ancora stato creato, viene creato qui il documento. La creazione del documento è fatta attraverso una apposita Funzione di Documentale in modo da astrarre i documenti dalla Fattura a cui sono associati
            If (CodiceDocumentoGenerato = 0) Then
                'Il Documento non esiste, viene creato
                CodiceDocumentoGenerato = FunzioniDocumentale.SalvaFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, NomeFile, PercorsoFileCompleto, 0, "Comunicazione " & Comunicazione.Codice.ToString, Comunicazione.Tipologia, Comunicazione.Codice.ToString, "", "", Login.Utente, 0, Mime, System.DateTime.Today.ToString("yyyyMMdd"), FunzioniDocumentale.TipoPercorso.Database, Comunicazione.Codice, Intestatario, 0)
                If (CodiceDocumentoGenerato = 0) Then
                    Throw New Exception("er_generacomunicazioni")
                End If
            Else
                'Il Documento esiste già, essendo stato generato precedentemente per la comunicazione Corrente. Non è necessario fare nulla.
            End If

            'A questo punto, il documento relativo ad una comunicazione è stato creato, è possibile aggiungerllo all'area di transito in modo da gestire le mail
            'Prima prepara l'area di tranito in modo da avere il documento con gli estreni necessari alla generazione delle mail
            If Not FunzioniDocumentale.SettaFiltriRicercaDocumento(DBData, DBDataTran, CodiceDocumentoGenerato, Intestatario, "", 0, "", "", "", "", "", "", "", "", "", "", 0, "", 0D, Nothing) Then
                Throw New Exception("er_SettaFiltriRicercaDocumento")
            End If
            'Ora, il documento creato può essere aggiunto all'aearea di transito in modo da gestire le mail in modo automantico
            If Not InserisciInDocumentiInAreaDiTransito(DBData, DBDataTran, CodiceDocumentoGenerato) Then
                Throw New Exception("er_InserisciInDocumentiInAreaDiTransito")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the dt_arch CODICE of the matching row, or 0 when there is none. An exception is
    ''' logged and rethrown, so a failed lookup makes the caller fail instead of saving a new
    ''' document.
    ''' </summary>
    Private Function GeneraComunicazioni_ControllaSeDocumentoComunicazioneGiaCreato(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal TipoDocumento As String, ByVal CodiceComunicazione As Integer, ByVal Intestatario As String, ByVal NumeroDocumento As String) As Integer
        Try
            ' Only CodiceComunicazione, an Integer, is written into the SQL text. The other values
            ' go through ODBC positional ? markers, so the AddWithValue calls below must stay in
            ' the order DITTA, ELEINTESTATARIO, TIPO, NUMERO. The parameter names are not used for
            ' matching.
            Dim SqlQuery = "SELECT CODICE FROM dt_arch WHERE DITTA=? AND ELEINTESTATARIO=?" & _
                " AND TIPO=?  AND COMUNICAZIONE=" & CodiceComunicazione & " AND NUMERO=?"
            Dim Comando As New Odbc.OdbcCommand(SqlQuery, DBData, DBDataTran)
            Comando.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Comando.Parameters.AddWithValue("@ELEINTESTATARIO", If(Intestatario, ""))
            Comando.Parameters.AddWithValue("@TIPO", If(TipoDocumento, ""))
            Comando.Parameters.AddWithValue("@NUMERO", If(NumeroDocumento, ""))
            ' ExecuteScalar reads the first column of the first row. It returns Nothing when no
            ' row matches and DBNull.Value when CODICE is NULL, and both cases leave the result at
            ' 0.
            Dim Lettore = Comando.ExecuteScalar
            Dim Risultato As Integer = 0
            If Not (Lettore Is Nothing) AndAlso Not (Lettore Is DBNull.Value) Then
                If Lettore.ToString <> "" Then
                    Risultato = Integer.Parse(Lettore)
                End If
            End If
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Function
#End Region

#Region "Liste di Invio degli Intestatari - Funzioni"
    ''' <summary>
    ''' Creates a send list for the current company on its own connection and with no transaction.
    ''' It returns the new CODICE, or 0 when anything fails, because Return Nothing in an Integer
    ''' function gives 0.
    ''' </summary>
    Function InserisciListaDiInvio(ByVal Descrizione As String) As Integer
        Dim DBAzienda As New Data.Odbc.OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            Dim CodiceNuovaLista As Integer = 1
            ' The new code is one more than the company's highest CODICE. For example, a maximum
            ' of 7 gives 8. When no value comes back, or it is not above 0, the code stays 1.
            Dim CodiceMassimo As Object = Utility.GetCodeValue(DBAzienda, "dt_listediinvio", Login.Azienda, "DITTA", "MAX(CODICE)", False, Nothing, "", -1)
            If Not (CodiceMassimo Is Nothing) AndAlso Not (CodiceMassimo Is DBNull.Value) Then
                If Integer.Parse(CodiceMassimo) > 0 Then
                    CodiceNuovaLista = Integer.Parse(CodiceMassimo) + 1
                End If
            End If

            Dim Query As String = "INSERT INTO dt_listediinvio (INUSE,USERINUSE,PRGINUSE,STATO,DITTA,CODICE,DESCRIZIONE,ELEMENTIAGGIUNTI,ELEMENTIESCLUSI)"
            ' A new list starts unlocked, with STATO '' and empty ELEMENTIAGGIUNTI and
            ' ELEMENTIESCLUSI. STATO '' is the active state that the restore and filter-delete
            ' routines test for, while 'A' marks an annulled list.
            Query &= " VALUES(0,'','','',?," & CodiceNuovaLista & ",?,'','')"
            Dim Comando As New Data.Odbc.OdbcCommand(Query, DBAzienda)
            Comando.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Comando.Parameters.AddWithValue("@DESCRIZIONE", If(Descrizione, ""))
            If Comando.ExecuteNonQuery <= 0 Then
                Throw New Exception("er_inseriscilistadiinvio")
            End If
            DBAzienda.Close()
            Return CodiceNuovaLista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then
                DBAzienda.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Runs on the caller's connection without a transaction. When no row matches the company and
    ''' Codice, zero rows are affected; the method throws, logs the error and returns False.
    ''' </summary>
    Function ModificaListaDiInvio(ByVal Codice As Integer, ByVal Descrizione As String, ByVal ElementiEsclusi As String, ByVal ElementiAggiunti As String, ByRef DBdata As Data.Odbc.OdbcConnection) As Boolean
        Try
            Dim Query As String = "UPDATE dt_listediinvio SET"
            Query &= " DESCRIZIONE=?,"
            Query &= " ELEMENTIAGGIUNTI=?,"
            Query &= " ELEMENTIESCLUSI=?"
            Query &= " WHERE DITTA=? AND CODICE=" & Codice
            Dim Comando As New Data.Odbc.OdbcCommand(Query, DBdata)
            ' The bind order follows the ? markers in the SQL: DESCRIZIONE, ELEMENTIAGGIUNTI,
            ' ELEMENTIESCLUSI, DITTA. This differs from the order of the method's parameters,
            ' where ElementiEsclusi comes before ElementiAggiunti.
            Comando.Parameters.AddWithValue("@DESCRIZIONE", If(Descrizione, ""))
            Comando.Parameters.AddWithValue("@ELEMENTIAGGIUNTI", If(ElementiAggiunti, ""))
            Comando.Parameters.AddWithValue("@ELEMENTIESCLUSI", If(ElementiEsclusi, ""))
            Comando.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            If Comando.ExecuteNonQuery <= 0 Then
                Throw New Exception("er_modificalistadiinvio")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens a connection and a transaction so that the list and its filters are annulled together
    ''' or not at all.
    ''' </summary>
    Function AnnullaListaDiInvio(ByVal Codice As Integer) As Boolean
        Dim DBAzienda As New Data.Odbc.OdbcConnection
        Dim DBTran As Data.Odbc.OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBTran = DBAzienda.BeginTransaction
            If Not AnnullaListaDiInvio(DBAzienda, DBTran, Codice) Then
                Throw New Exception("er_AnnullaListaDiInvio_" & Codice)
            End If
            DBTran.Commit()
            DBAzienda.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then
                DBAzienda.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Sets STATO to 'A' first on the list and then on its filters. The list update must report at
    ''' least one row, but the filter count is ignored, so a list with no filters is still annulled.
    ''' </summary>
    Function AnnullaListaDiInvio(ByRef DBdata As Data.Odbc.OdbcConnection, ByRef DBdataTran As Data.Odbc.OdbcTransaction, ByVal Codice As Integer) As Boolean
        Try
            '1)  Annulla la lista
            Dim Wc As New Specialized.StringCollection
            Wc.Add("DITTA='" & Login.Azienda & "'")
            Wc.Add("CODICE=" & Codice)
            If Utility.SetFlag(DBdata, DBdataTran, "dt_listediinvio", "A", "STATO", Wc) <= 0 Then
                Throw New Exception("er_annullalistadiinvio")
            End If
            '2) Annulla i filtri associati
            Wc = New Specialized.StringCollection
            Wc.Add("DITTA='" & Login.Azienda & "'")
            Wc.Add("CODICELISTA=" & Codice)
            Dim Risultato As Integer = Utility.SetFlag(DBdata, DBdataTran, "dt_listediinvio_filtri", "A", "STATO", Wc)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection and a transaction so that the list and its filters are restored together
    ''' or not at all.
    ''' </summary>
    Function RipristinaListaDiInvio(ByVal Codice As Integer) As Boolean
        Dim DBAzienda As New Data.Odbc.OdbcConnection
        Dim DBTran As Data.Odbc.OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBTran = DBAzienda.BeginTransaction
            If Not RipristinaListaDiInvio(DBAzienda, DBTran, Codice) Then
                Throw New Exception("er_RipristinaListaDiInvio_" & Codice)
            End If
            DBTran.Commit()
            DBAzienda.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then
                DBAzienda.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Mirrors AnnullaListaDiInvio but writes STATO '' back. The list row must be affected, and the
    ''' number of restored filters is not checked.
    ''' </summary>
    Function RipristinaListaDiInvio(ByRef DBdata As Data.Odbc.OdbcConnection, ByRef DBdataTran As Data.Odbc.OdbcTransaction, ByVal Codice As Integer) As Boolean
        Try
            '1)  Ripristina la lista
            Dim Wc As New Specialized.StringCollection
            Wc.Add("DITTA='" & Login.Azienda & "'")
            Wc.Add("CODICE=" & Codice)
            Dim Risultato As Integer = Utility.SetFlag(DBdata, DBdataTran, "dt_listediinvio", "", "STATO", Wc)
            If Risultato <= 0 Then
                Throw New Exception("er_annullalistadiinvio")
            End If
            '2) Ripristina i filtri associati
            Wc = New Specialized.StringCollection
            Wc.Add("DITTA='" & Login.Azienda & "'")
            Wc.Add("CODICELISTA=" & Codice)
            Risultato = Utility.SetFlag(DBdata, DBdataTran, "dt_listediinvio_filtri", "", "STATO", Wc)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds one filter row for the list on the caller's connection, without a transaction.
    ''' CodiceLista is written into the SQL text, and the six bound values must stay in the order
    ''' DITTA, TIPOFILTRO, DB, TABELLA, CAMPO, VALORE.
    ''' </summary>
    Function InserisciFiltriListaDiInvio(ByVal CodiceLista As Integer, ByVal TipoFiltro As String, ByVal DB As String, ByVal Tabella As String, ByVal Campo As String, ByVal Valore As String, ByRef DBdata As Data.Odbc.OdbcConnection) As Boolean
        Try
            Dim Query As String = "INSERT INTO dt_listediinvio_filtri (INUSE,USERINUSE,PRGINUSE,STATO,DITTA,CODICELISTA,TIPOFILTRO,DB,TABELLA,CAMPO,VALORE)"
            Query &= " VALUES(0,'','','',?,"
            Query &= CodiceLista & ","
            Query &= "?,"
            Query &= "?,"
            Query &= "?,"
            Query &= "?,"
            Query &= "?)"
            Dim Comando As New Data.Odbc.OdbcCommand(Query, DBdata)
            Comando.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Comando.Parameters.AddWithValue("@TIPOFILTRO", If(TipoFiltro, ""))
            Comando.Parameters.AddWithValue("@DB", If(DB, ""))
            Comando.Parameters.AddWithValue("@TABELLA", If(Tabella, ""))
            Comando.Parameters.AddWithValue("@CAMPO", If(Campo, ""))
            Comando.Parameters.AddWithValue("@VALORE", If(Valore, ""))
            If Comando.ExecuteNonQuery <= 0 Then
                Throw New Exception("er_inseriscilistadiinvio_filtri")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Function EliminaFiltriListaDiInvio(ByVal CodiceLista As Integer, ByRef DBdata As Data.Odbc.OdbcConnection) As Boolean
        Try
            ' Deletes only active filters (STATO ''), so filters of an annulled list are kept.
            ' Deleting zero rows still counts as success.
            Dim Query As String = "DELETE FROM dt_listediinvio_filtri WHERE STATO='' AND DITTA='" & Login.Azienda & "' AND CODICELISTA=" & CodiceLista
            Dim Comando As New Data.Odbc.OdbcCommand(Query, DBdata)
            Dim Risultato As Integer = Comando.ExecuteNonQuery
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region



    ''' <summary>
    ''' Locks the given dt_arch documents inside a transaction of its own. If the inner call fails,
    ''' the lock update is rolled back.
    ''' </summary>
    Function BloccaRecord(ByVal ArrayCodiciDocumenti As ArrayList) As Boolean
        Dim DBAzienda As New Data.Odbc.OdbcConnection
        Dim DBTran As Data.Odbc.OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBTran = DBAzienda.BeginTransaction
            If Not BloccaRecord(DBAzienda, DBTran, ArrayCodiciDocumenti) Then
                Throw New Exception("er_BloccaRecord_ArrayCodiciDocumenti")
            End If
            DBTran.Commit()
            DBAzienda.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then
                DBAzienda.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Builds a comma-separated list of codes above zero. For example, "5", " ", "0", "12" gives
    ''' "5,12". A value that is not an integer makes Integer.Parse throw, and the method returns
    ''' False.
    ''' </summary>
    Function BloccaRecord(ByRef DBdata As Data.Odbc.OdbcConnection, ByRef DBdataTran As Data.Odbc.OdbcTransaction, ByVal ArrayCodiciDocumenti As ArrayList) As Boolean
        Try
            Dim Codici As String = ""
            For Each Codice In ArrayCodiciDocumenti
                If (Codice & "").trim <> "" AndAlso Integer.Parse((Codice & "").trim) > 0 Then
                    Codici &= Codice & ","
                End If
            Next
            Codici = Codici.TrimEnd(",")
            ' An empty or all-skipped list runs no update and returns True. Otherwise at least one
            ' row must be updated, or the method throws.
            If (Codici & "").Trim <> "" Then
                Dim Query As String = " UPDATE dt_arch "
                ' Marks the rows with the current Login.SessionID and the program name
                ' 'GestioneInvioDocumenti'. SbloccaRecord later finds these locks by the same two
                ' values.
                Query &= " SET INUSE=1, USERINUSE='" & Login.SessionID & "', PRGINUSE='GestioneInvioDocumenti'"
                ' Rows with a NULL or empty DITTA are locked as well as the current company's
                ' rows.
                Query &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
                Query &= " AND CODICE IN (" & Codici & ")"
                Dim Comando As New Data.Odbc.OdbcCommand(Query, DBdata, DBdataTran)
                If Comando.ExecuteNonQuery <= 0 Then
                    Throw New Exception("Impossibile bloccare il record")
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The literal "SessionID" is the default value and means that the current login session should
    ''' be used. Any other string is taken as the session whose locks are released.
    ''' </summary>
    Function SbloccaRecord(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBAzienda As New Data.Odbc.OdbcConnection
        Dim DBTran As Data.Odbc.OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBTran = DBAzienda.BeginTransaction
            If Not SbloccaRecord(DBAzienda, DBTran, SbloccaInteroLogin, SessionID) Then
                Throw New Exception("er_SbloccaRecord_SessionID" & SessionID)
            End If
            DBTran.Commit()
            DBAzienda.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then
                DBAzienda.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Chooses which locks to release. With SbloccaInteroLogin, every USERINUSE that starts with
    ''' Login.IDLogin is matched. Otherwise the current session is matched, or the given SessionID
    ''' with its quotes doubled for the SQL literal.
    ''' </summary>
    Function SbloccaRecord(ByRef DBdata As Data.Odbc.OdbcConnection, ByRef DBdataTran As Data.Odbc.OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim Wc As New Specialized.StringCollection
            If SbloccaInteroLogin Then
                Wc.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                If SessionID = "SessionID" Then
                    Wc.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    Wc.Add("USERINUSE='" & Replace(SessionID, "'", "''") & "'")
                End If
            End If
            ' The PRGINUSE condition limits the release to locks taken by BloccaRecord. The
            ' conditions are then handed to Utility.DBRecordLock, and a False result throws.
            Wc.Add("PRGINUSE='GestioneInvioDocumenti'")
            Dim Risultato As Boolean = Utility.DBRecordLock(DBdata, DBdataTran, "dt_arch", Wc, False, "SessionID", "GestioneInvioDocumenti", True)
            If Not Risultato Then
                Throw New Exception("er_BloccaRecord")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function



#Region "Nuova gestione file Bartolini solo DDT"
    ''' <summary>
    ''' Holds one row of dt_bartoliniddt_row as filled by RiempiStrutturaRigaBorderoLibera, from the
    ''' columns of the same names.
    ''' </summary>
    Public Structure RigaBorderoLibera
        Dim Inuse As Boolean
        Dim PWUtente As String
        Dim Chiave As Integer
        Dim NumeroDDT As String
        Dim DataDDT As String
        Dim Cliente As String
        Dim Indirizzo As String
        Dim Colli As Decimal
        Dim PesoLordo As Decimal
        Dim Volume As Decimal
    End Structure
    Private Function RiempiStrutturaRigaBorderoLibera(ByVal RigheDati As IEnumerator) As RigaBorderoLibera
        Try
            ' Each column is converted implicitly into its field. If any conversion fails, such as
            ' a DBNull in a numeric column, the exception is logged. Return Nothing then yields a
            ' structure with default field values, and the caller still adds it to its list.
            Dim TestataSerie As New RigaBorderoLibera With {.INUSE = RigheDati.Current("INUSE"), .PWUTENTE = RigheDati.Current("PWUTENTE"), .CHIAVE = RigheDati.Current("CHIAVE"), .NUMERODDT = RigheDati.Current("NUMERODDT"), .DATADDT = RigheDati.Current("DATADDT"), .Cliente = RigheDati.Current("CLIENTE"), .Indirizzo = RigheDati.Current("INDIRIZZO"), .Colli = RigheDati.Current("COLLI"), .PesoLordo = RigheDati.Current("PESOLORDO"), .Volume = RigheDati.Current("VOLUME")}
            Return TestataSerie
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens a connection only for reading and passes no transaction.
    ''' </summary>
    Public Function RecuperaRigheBorderoLibera(ByVal Vettore As String) As ArrayList
        Dim DBAzienda As New Data.Odbc.OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            Dim DBdataTran As Data.Odbc.OdbcTransaction = Nothing
            Dim Risultato As ArrayList = RecuperaRigheBorderoLibera(DBAzienda, DBdataTran, Vettore)

            DBAzienda.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then
                DBAzienda.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Convenience overload for a caller that already has an open connection and no transaction.
    ''' </summary>
    Public Function RecuperaRigheBorderoLibera(ByRef DBdata As Odbc.OdbcConnection, ByVal Vettore As String) As ArrayList
        Try
            Return RecuperaRigheBorderoLibera(DBdata, Nothing, Vettore)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads the rows of the latest bordero of the given carrier, meaning the highest CHIAVE in
    ''' dt_bartoliniddt for that VETTORERIF. If the carrier has no bordero, MAX returns NULL, the
    ''' Integer assignment throws, and the method logs the error and returns Nothing.
    ''' </summary>
    Public Function RecuperaRigheBorderoLibera(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Vettore As String) As ArrayList
        Try
            Dim query As String = "SELECT MAX(CHIAVE) FROM dt_bartoliniddt WHERE VETTORERIF = ?"
            Dim DBcomand As Odbc.OdbcCommand = Nothing
            ' The command gets the transaction only when one is passed in. An ODBC command on a
            ' connection with a pending transaction must carry that transaction.
            If (DBdataTran Is Nothing) Then
                DBcomand = New Odbc.OdbcCommand(query, DBdata)
            Else
                DBcomand = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
            End If
            DBcomand.Parameters.AddWithValue("@VETTORERIF", If(Vettore, ""))
            Dim ChiaveBordero As Integer = DBcomand.ExecuteScalar()
            Dim Risultato As New ArrayList
            query = "SELECT * FROM dt_bartoliniddt_row WHERE CHIAVEBORDERO = " & ChiaveBordero
            If (DBdataTran Is Nothing) Then
                DBcomand = New Odbc.OdbcCommand(query, DBdata)
            Else
                DBcomand = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
            End If
            Dim Dader As New Odbc.OdbcDataAdapter(DBcomand)
            Dim DT As New DataTable
            Dader.Fill(DT)
            ' The row enumerator is passed as it is, and RiempiStrutturaRigaBorderoLibera reads
            ' the current row through RigheDati.Current.
            Dim Dati As IEnumerator = DT.Rows.GetEnumerator
            While (Dati.MoveNext)
                Risultato.Add(RiempiStrutturaRigaBorderoLibera(Dati))
            End While
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens a connection and a transaction, then delegates the insert to the overload that takes
    ''' both. It commits on success and rolls back when the inner call returns False or throws.
    ''' </summary>
    Public Function InserisciRigaBorderoTemp(ByVal NumeroDDT As String, ByVal DataDDT As String, ByVal Cliente As String, ByVal Indirizzo As String, ByVal NumeroColli As String, ByVal PesoLordo As String, ByVal Volume As String, ByVal Vettore As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If (Not InserisciRigaBorderoTemp(DBData, DBDataTran, NumeroDDT, DataDDT, Cliente, Indirizzo, NumeroColli, PesoLordo, Volume, Vettore)) Then
                Throw New Exception("er_InserisciRigaBorderoTemp")
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If (Not DBDataTran Is Nothing) Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If (DBData.State = ConnectionState.Open) Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's connection but starts its own transaction on it, so that connection must
    ''' not already have a transaction in progress. The connection is closed both on success and in
    ''' Finally, so it is closed when this method returns.
    ''' </summary>
    Public Function InserisciRigaBorderoTemp(ByVal DBData As Odbc.OdbcConnection, ByVal NumeroDDT As String, ByVal DataDDT As String, ByVal Cliente As String, ByVal Indirizzo As String, ByVal NumeroColli As String, ByVal PesoLordo As String, ByVal Volume As String, ByVal Vettore As String) As Boolean
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBDataTran = DBData.BeginTransaction()
            If (Not InserisciRigaBorderoTemp(DBData, DBDataTran, NumeroDDT, DataDDT, Cliente, Indirizzo, NumeroColli, PesoLordo, Volume, Vettore)) Then
                Throw New Exception("er_InserisciRigaBorderoTemp")
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If (Not DBDataTran Is Nothing) Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If (DBData.State = ConnectionState.Open) Then
                DBData.Close()
            End If
        End Try
    End Function

#End Region

End Class
