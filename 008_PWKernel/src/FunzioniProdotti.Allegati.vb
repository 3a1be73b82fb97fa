' Keeps product attachments and product category links in step with the database. Each public
' attachment operation has a wrapper that opens the company and archive connections, begins one
' transaction on each, calls the overload that takes those connections, and commits only when that
' overload succeeds. The inner overloads never commit or roll back, so a caller can chain them
' inside a larger transaction of its own. Attachment rows live in an_prod_all, while the stored
' file is created or removed through FunzioniDocumentale. Each method shown catches and logs its
' own exceptions and reports failure through its return value instead of throwing.
Imports System.IO
Imports System.Data.Odbc
Imports PWDataDefine
Imports System.Collections
Imports PWNetOffice
Imports Siberix.ReportWriter
Imports System.Drawing


Partial Public Class FunzioniProdotti
#Region "Legami categorie prodotti"
    ''' <summary>
    ''' Makes every grid product other than CodiceProdotto carry exactly the category links of
    ''' CodiceProdotto: its existing links are deleted first, then the main product's links are
    ''' inserted again under the grid product's code. The first failed delete or insert throws and
    ''' the method returns False. Nothing is rolled back here, so earlier deletes and inserts remain
    ''' pending in the caller's transaction until the caller rolls back.
    ''' </summary>
    Public Function RiallineaCategorieProdDaGriglia(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal ListaProdottiDaGriglia As ArrayList) As Boolean
        Try
            Dim Prodotto As Prodotto
            Dim ListaLegamiCategoriaProdotto, ListaLegamiProdotto As ArrayList
            Dim LegameProdotto As LegameCategorieProdotti
            'recupero legami categoria prodotto del prodotto principale
            ListaLegamiCategoriaProdotto = RecuperaLegameCategorieDaCodiceProdotti(DBdata, DBdataTran, CodiceProdotto, Nothing, "")
            'se sto inserendo prodotti in griglia allora ricopio il legame categoria prodotto su tutti i prodotti
            For Each Prodotto In ListaProdottiDaGriglia
                ' The main product is skipped; otherwise its own links would be deleted and then
                ' copied from a list read before the deletion.
                If Prodotto.Codice <> CodiceProdotto Then
                    ListaLegamiProdotto = RecuperaLegameCategorieDaCodiceProdotti(DBdata, DBdataTran, Prodotto.Codice, Nothing, "")
                    ' All old links are removed before any insert, so a grid product never ends up
                    ' with a mix of its previous categories and the copied ones.
                    For Each LegameProdotto In ListaLegamiProdotto
                        If Not EliminaLegameCategorieProdotti(DBdata, DBdataTran, LegameProdotto.Chiave, False) Then
                            Throw New Exception("er_EliminaLegameCategorieProdotti")
                        End If
                    Next
                    ' The list read once at the start is reused for every grid product, and it
                    ' keeps Codice, CodicePadre, Livello and TipoCategoria unchanged.
                    For Each LegameProdotto In ListaLegamiCategoriaProdotto
                        If Not InserisciLegameCategorieProdotti(DBdata, DBdataTran, LegameProdotto.Codice, LegameProdotto.CodicePadre, LegameProdotto.Livello, Prodotto.Codice, LegameProdotto.TipoCategoria, "", False) Then
                            Throw New Exception("er_InserisciLegameCategorieProdotti")
                        End If
                    Next
                End If
            Next
            'ritorno ok
            RiallineaCategorieProdDaGriglia = True
        Catch ex As Exception
            ' Any failure, including an element of ListaProdottiDaGriglia that cannot be cast to
            ' Prodotto, ends up here as False.
            Utility.LogRecord(ex, Login.Utente)
            RiallineaCategorieProdDaGriglia = False
        End Try
    End Function

#End Region

#Region "Allegati"

    ''' <summary>
    ''' Maps the current row of a reader onto an AllegatoProdotto. A conversion error in any column,
    ''' for example a PREDEFINITO value such as "1" that Boolean.Parse rejects, is logged and the
    ''' whole record comes back as Nothing.
    ''' </summary>
    Private Function RiempiStrutturaAllegatoProdotto(ByVal DBRead As IDataReader) As AllegatoProdotto
        Try
            Dim AllegatoProdotto As New AllegatoProdotto
            AllegatoProdotto.Chiave = DBRead("CHIAVE")
            AllegatoProdotto.CodiceProdotto = DBRead("CODICEPRODOTTO")
            AllegatoProdotto.CodiceDocumento = DBRead("CODICEDOCUMENTO")
            AllegatoProdotto.Descrizione = DBRead("DESCRIZIONE")
            AllegatoProdotto.Predefinito = False
            ' DBNull concatenated with "" gives "", so a null flag leaves the default False; only
            ' non-empty text such as "true" or "False" is parsed.
            If DBRead("PREDEFINITO") & "" <> "" Then AllegatoProdotto.Predefinito = Boolean.Parse(DBRead("PREDEFINITO"))
            AllegatoProdotto.TipoDocumento = DBRead("TIPODOCUMENTO")
            AllegatoProdotto.TipoImmagine = DBRead("TIPOIMMAGINE")
            AllegatoProdotto.VisualizzaSulWeb = False
            If DBRead("VISUALIZZAWEB") & "" <> "" Then AllegatoProdotto.VisualizzaSulWeb = Boolean.Parse(DBRead("VISUALIZZAWEB"))
            AllegatoProdotto.CriterioPubblicazione = DBRead("CRITERIOPUBBLICAZIONE")
            Return AllegatoProdotto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    'recupera allegato 
    Public Function RecuperaAllegato(ByVal Chiave As Integer) As AllegatoProdotto
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' Delegates to the transactional overload with no transaction, on a connection that
            ' exists only for this call.
            RecuperaAllegato = RecuperaAllegato(DBdata, Nothing, Chiave)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Closes the connection on the error path as well, because the Close in the Try block
            ' is skipped when an exception is thrown.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    Public Function RecuperaAllegato(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As AllegatoProdotto
        Try
            Return RecuperaAllegato(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the attachment whose CHIAVE equals Chiave. When no row matches, the freshly built
    ''' AllegatoProdotto is returned unchanged, and EliminaAllegato relies on its Chiave being 0 or
    ''' less to detect that. When several rows match, the last one read wins.
    ''' </summary>
    Public Function RecuperaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As AllegatoProdotto
        Try
            Dim AllegatoProdotto As New AllegatoProdotto
            Dim SelectCmd As String
            Dim DBCmd As OdbcCommand = Nothing
            Dim DBAdapter As OdbcDataAdapter
            Dim DBTable As DataTable
            Dim DBRead As IDataReader
            'compongo e lancio la select
            SelectCmd = "SELECT * FROM an_prod_all WHERE CHIAVE=" & Chiave
            'inizializzo datatabase
            If DBdataTran Is Nothing Then
                ' A command on a connection with a pending transaction must be given that
                ' transaction, so the constructor with the transaction is used whenever one is
                ' passed.
                DBCmd = New OdbcCommand(SelectCmd, DBdata)
            Else
                DBCmd = New OdbcCommand(SelectCmd, DBdata, DBdataTran)
            End If
            DBAdapter = New OdbcDataAdapter(DBCmd)
            DBTable = New DataTable
            DBAdapter.Fill(DBTable)
            ' The rows are buffered into a DataTable first, so the reader no longer depends on the
            ' database cursor.
            DBRead = DBTable.CreateDataReader()
            While DBRead.Read
                AllegatoProdotto = RiempiStrutturaAllegatoProdotto(DBRead)
            End While
            DBRead.Close()
            RecuperaAllegato = AllegatoProdotto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection for a single read and returns Nothing on any error, which differs
    ''' from an empty list meaning no attachments.
    ''' </summary>
    Public Function RecuperaAllegati(ByVal CodiceProdotto As String, Optional ByVal TipoDocumento As String = Nothing, Optional ByVal TipoImmagine As String = Nothing) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            RecuperaAllegati = RecuperaAllegati(DBdata, Nothing, CodiceProdotto, TipoDocumento, TipoImmagine)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    Public Function RecuperaAllegati(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String, Optional ByVal TipoDocumento As String = Nothing, Optional ByVal TipoImmagine As String = Nothing) As ArrayList
        Try
            Return RecuperaAllegati(DBdata, Nothing, CodiceProdotto, TipoDocumento, TipoImmagine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists the attachments of one product, optionally narrowed to a document type and an image
    ''' type.
    ''' </summary>
    Public Function RecuperaAllegati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, Optional ByVal TipoDocumento As String = Nothing, Optional ByVal TipoImmagine As String = Nothing) As ArrayList
        Try
            Dim Allegati As New ArrayList
            Dim SelectCmd As String
            Dim DBCmd As OdbcCommand = Nothing
            Dim DBAdapter As OdbcDataAdapter
            Dim DBTable As DataTable
            Dim DBRead As IDataReader
            'compongo e lancio la select
            SelectCmd = "SELECT * FROM an_prod_all WHERE CODICEPRODOTTO=?"
            'compongo clausole where addizionali
            If TipoDocumento IsNot Nothing Then SelectCmd &= " AND TIPODOCUMENTO=?"
            ' Passing Nothing omits a filter altogether, while passing "" filters on an empty
            ' column value.
            If TipoImmagine IsNot Nothing Then SelectCmd &= " AND TIPOIMMAGINE=?"
            'riordino i record mettendo in evidenza l'allegato predefinito
            SelectCmd &= " ORDER BY PREDEFINITO DESC"
            'inizializzo datatabase
            If DBdataTran Is Nothing Then
                DBCmd = New OdbcCommand(SelectCmd, DBdata)
            Else
                DBCmd = New OdbcCommand(SelectCmd, DBdata, DBdataTran)
            End If
            ' ODBC parameters are bound by position to the question marks, not by name, so they
            ' must be added in the same order and under the same conditions as the placeholders
            ' appended above.
            DBCmd.Parameters.AddWithValue("CODICEPRODOTTO", If(CodiceProdotto, ""))
            If TipoDocumento IsNot Nothing Then DBCmd.Parameters.AddWithValue("TIPODOCUMENTO", TipoDocumento)
            If TipoImmagine IsNot Nothing Then DBCmd.Parameters.AddWithValue("TIPOIMMAGINE", TipoImmagine)
            DBAdapter = New OdbcDataAdapter(DBCmd)
            DBTable = New DataTable
            DBAdapter.Fill(DBTable)
            DBRead = DBTable.CreateDataReader()
            ' Because of ORDER BY PREDEFINITO DESC, when the flag holds the lowercase text written
            ' by InserisciRigaAllegato, 'true' sorts after 'false' and the default attachment
            ' comes first.
            While DBRead.Read
                Allegati.Add(RiempiStrutturaAllegatoProdotto(DBRead))
            End While
            DBRead.Close()
            RecuperaAllegati = Allegati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Inserts an attachment in its own pair of transactions and returns the new attachment key, or
    ''' -1 on failure.
    ''' </summary>
    Public Function InserisciAllegato(ByVal CodiceProdotto As String,
                                      ByVal DescrizioneAllegato As String,
                                      ByVal NumeroDocumento As String,
                                      ByVal DataDocumento As Integer,
                                      ByVal TipoDocumento As String,
                                      ByVal OriginalUploadedFile As String,
                                      ByVal FileTemporaneo As String,
                                      ByVal TipoImmagine As String,
                                      ByVal Predefinito As Boolean,
                                      ByVal VisualizzaSulWeb As Boolean,
                                      ByVal CriterioPubblicazione As String,
                                      ByVal MultiLingua As Boolean,
                                      ByVal DescrizioniInLingua As ArrayList,
                                      ByVal RiallineaProdDaGriglia As Boolean,
                                      ByVal ArchivioInDB As Boolean) As Integer
        Dim DBdata As New OdbcConnection
        Dim myTran As OdbcTransaction = Nothing
        Dim DBarchivio As New OdbcConnection
        Dim myTranArchivio As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            myTran = DBdata.BeginTransaction()
            DBarchivio.ConnectionString = Login.DBArchivioString
            DBarchivio.Open()
            ' The archive database has a separate connection and transaction, because the file
            ' content may be written there while the attachment row goes to the company database.
            myTranArchivio = DBarchivio.BeginTransaction()
            'inserisco allegato
            Dim CodiceAllegato As Integer = InserisciAllegato(DBdata, myTran, DBarchivio, myTranArchivio, CodiceProdotto, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento, OriginalUploadedFile, FileTemporaneo, TipoImmagine, Predefinito, VisualizzaSulWeb, CriterioPubblicazione, MultiLingua, DescrizioniInLingua, RiallineaProdDaGriglia, ArchivioInDB)
            'se è stato inserito allora va avanti
            If CodiceAllegato > 0 Then
                ' The company transaction is committed first and then cleared, so a later
                ' exception rolls back only the archive transaction and never calls Rollback on a
                ' committed one.
                myTran.Commit()
                myTran = Nothing
                myTranArchivio.Commit()
                DBdata.Close()
                DBarchivio.Close()
                InserisciAllegato = CodiceAllegato
            Else
                ' A result of 0 or less from the inner overload is treated as failure, so both
                ' transactions are rolled back in the catch block.
                Throw New Exception("er_InserisciAllegato")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If myTran IsNot Nothing Then myTran.Rollback()
            If myTranArchivio IsNot Nothing Then myTranArchivio.Rollback()
            InserisciAllegato = -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBarchivio.State <> ConnectionState.Closed Then DBarchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Saves the uploaded file as a document, sets its search filters, writes the an_prod_all row,
    ''' clears PREDEFINITO on its siblings when needed and optionally realigns the grid products.
    ''' Any step that fails throws, and the result is -1 without a rollback, which is left to the
    ''' caller.
    ''' </summary>
    Public Function InserisciAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                      ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction,
                                      ByVal CodiceProdotto As String,
                                      ByVal DescrizioneAllegato As String,
                                      ByVal NumeroDocumento As String,
                                      ByVal DataDocumento As Integer,
                                      ByVal TipoDocumento As String,
                                      ByVal OriginalUploadedFile As String,
                                      ByVal FileTemporaneo As String,
                                      ByVal TipoImmagine As String,
                                      ByVal Predefinito As Boolean,
                                      ByVal VisualizzaSulWeb As Boolean,
                                      ByVal CriterioPubblicazione As String,
                                      ByVal MultiLingua As Boolean,
                                      ByVal DescrizioniInLingua As ArrayList,
                                      ByVal RiallineaProdDaGriglia As Boolean,
                                      ByVal ArchivioInDB As Boolean) As Integer

        Try

            Dim DescrizioneFile As String
            Dim FileName As String
            Dim DestinationPath As String
            Dim FunzioniDocumentale As New FunzioniDocumentale(Login)
            Dim CodiceDocumento As Integer
            Dim CodiceAllegato As Integer


            'DESCRIZIONE DEL DOCUMENTO: è LA STESSA DELL'articolo
            'descrizione allegato: per gli allegati è la descrizione (riga) + eventuale descrizione multilingua
            DescrizioneFile = DescrizioneAllegato
            ' Concatenating "" turns a Nothing file name into an empty string, so the index calls
            ' below do not throw.
            OriginalUploadedFile &= ""
            ' The extension is taken only when the last dot comes after the last backslash:
            ' "C:\doc\foto.jpg" gives ".jpg", while "C:\my.dir\file" gives "" because the dot
            ' belongs to a folder name.
            Dim EstensioneFileVoce As String = If(OriginalUploadedFile.LastIndexOf(".") > OriginalUploadedFile.LastIndexOf("\"), OriginalUploadedFile.Substring(OriginalUploadedFile.LastIndexOf("."), OriginalUploadedFile.Length - OriginalUploadedFile.LastIndexOf(".")), "")
            ' Replace strips every occurrence of the extension, not only the trailing one, so
            ' "foto.jpg" becomes "foto".
            If EstensioneFileVoce <> "" Then DescrizioneFile = DescrizioneFile.Replace(EstensioneFileVoce, "")


            'nome del file 
            FileName = OriginalUploadedFile.ToString.Substring(OriginalUploadedFile.LastIndexOf("\") + 1)
            'path destinazione 
            DestinationPath = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PWDOC, TipoDocumento, "", "", 0, "") & FileName

            'percorso completo del file che voglio passare per il salvataggio documento
            Dim CompletePath As String = Utility.DecryptData(FileTemporaneo)
            ' FileName is the part after the last backslash, or the whole string when there is
            ' none. An archive save receives only that name with the PWArchivio path type, while a
            ' file-system save receives the PWDOC folder for TipoDocumento plus the name, marked
            ' as relative.
            If ArchivioInDB Then
                CodiceDocumento = FunzioniDocumentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, FileName, CompletePath, 0, DescrizioneFile, If(TipoDocumento, ""), NumeroDocumento, "PRODOTTO", CodiceProdotto, Login.Utente, 0, EstensioneFileVoce.Replace(".", ""), DataDocumento, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, "", 0)
            Else
                CodiceDocumento = FunzioniDocumentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, DestinationPath, CompletePath, 0, DescrizioneFile, If(TipoDocumento, ""), NumeroDocumento, "PRODOTTO", CodiceProdotto, Login.Utente, 0, EstensioneFileVoce.Replace(".", ""), DataDocumento, FunzioniDocumentale.TipoPercorso.Relativo, 0, "", 0)
            End If
            ' SalvaFile signals failure by returning 0, and no attachment row may point at a
            ' document that was not saved.
            If CodiceDocumento = 0 Then
                Throw New Exception("er_inserisciallegato")
            End If
            'se il documento è stato salvato allora metto i filtri di ricerca
            If Not FunzioniDocumentale.SettaFiltriRicercaDocumento(DBdata, DBdataTran, CodiceDocumento, "", CodiceProdotto, 0, "", "", "", "", "", "", "", "", "", "", 0, "", 0D, Nothing) Then
                Throw New Exception("er_SettaFiltriRicercaDocumento")
            End If
            'inserisco riga allegato
            CodiceAllegato = InserisciRigaAllegato(DBdata, DBdataTran, CodiceProdotto, CodiceDocumento, DescrizioneAllegato, Predefinito, TipoDocumento, TipoImmagine, CriterioPubblicazione, VisualizzaSulWeb, MultiLingua, DescrizioniInLingua)
            ' InserisciRigaAllegato returns -1 on failure, so only a positive key counts as
            ' success.
            If CodiceAllegato > 0 Then
                'siccome l'allegato è stato settato come predefinito allora setto gli altri allegati a false
                If Predefinito Then
                    ' The siblings are the rows of the same company, product, document type and
                    ' image type; every one except the new row loses PREDEFINITO, which leaves one
                    ' default per group.
                    Dim Condizioni As New System.Collections.Specialized.StringCollection
                    Condizioni.Add("DITTA='" & Login.Azienda & "'")
                    Condizioni.Add("CHIAVE<>'" & CodiceAllegato & "'")
                    Condizioni.Add("CODICEPRODOTTO='" & Utility.ValidateString(CodiceProdotto, TelnoVan.TelnoVan.MatchType.SqlString) & "'")
                    Condizioni.Add("TIPODOCUMENTO='" & Utility.ValidateString(TipoDocumento, TelnoVan.TelnoVan.MatchType.SqlString) & "'")
                    Condizioni.Add("TIPOIMMAGINE='" & Utility.ValidateString(TipoImmagine, TelnoVan.TelnoVan.MatchType.SqlString) & "'")
                    Dim NumeroRecord As Integer
                    ' The number of rows updated is not checked, because a group that had no
                    ' previous default updates nothing.
                    NumeroRecord = Utility.SetFlag(DBdata, DBdataTran, "an_prod_all", "false", "PREDEFINITO", Condizioni)
                End If
                'se l'inserzione allegato è andata a buon fine allora rilancio il riallineamento dei prodotti in griglia del padre
                If RiallineaProdDaGriglia Then
                    ' Realignment runs only after the row is written, so the grid products receive
                    ' the new attachment as well.
                    If Not RiallineaAllegatiProdDaGriglia(DBdata, DBdataTran, DBArchivio, DBArchivioTran, CodiceProdotto, MultiLingua) Then
                        Throw New Exception("er_RiallineaAllegatiProdDaGriglia")
                    End If
                End If
                InserisciAllegato = CodiceAllegato
            Else
                Throw New Exception("er_inserisciallegato")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Earlier writes stay pending in the caller's transactions; the wrapper above rolls
            ' them back when it sees -1.
            InserisciAllegato = -1

        End Try
    End Function
    ''' <summary>
    ''' Writes one an_prod_all row and, when MultiLingua is True, its translated descriptions,
    ''' returning the new key or -1. Predefinito is a String here, so a Boolean argument arrives as
    ''' "True" or "False" and ToLower stores "true" or "false".
    ''' </summary>
    Public Function InserisciRigaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                    ByVal CodiceProdotto As String,
                                    ByVal CodiceDocumento As Integer,
                                    ByVal DescrizioneAllegato As String,
                                    ByVal Predefinito As String,
                                    ByVal TipoDocumento As String,
                                    ByVal TipoImmagine As String,
                                    ByVal CriterioPubblicazione As String,
                                    ByVal VisualizzaSulWeb As Boolean,
                                    ByVal MultiLingua As Boolean,
                                    ByVal DescrizioniInLingua As ArrayList) As Integer
        Try
            Dim CodiceAlleg As Integer
            CodiceAlleg = 1
            Dim SelectCmd, ChiaveAllegato As String
            SelectCmd = "SELECT MAX(CHIAVE) FROM an_prod_all"
            Dim DBcommand As New OdbcCommand(SelectCmd, DBdata, DBdataTran)
            ChiaveAllegato = DBcommand.ExecuteScalar & ""
            ' The new key is the highest CHIAVE in the table plus one, across all companies: a
            ' maximum of 41 gives 42, and an empty table, where MAX returns null and becomes "",
            ' gives 1.
            If ChiaveAllegato <> "" Then CodiceAlleg = Integer.Parse(ChiaveAllegato) + 1

            SelectCmd = "INSERT INTO an_prod_all " & "(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CODICEPRODOTTO,CODICEDOCUMENTO,DESCRIZIONE,PREDEFINITO,TIPODOCUMENTO,TIPOIMMAGINE,VISUALIZZAWEB,CRITERIOPUBBLICAZIONE)"
            SelectCmd &= " VALUES(0,'','',"
            SelectCmd &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            SelectCmd &= "'" & Login.Azienda & "','',"
            SelectCmd &= CodiceAlleg & ","
            SelectCmd &= "'" & Utility.ValidateString(CodiceProdotto, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            SelectCmd &= CodiceDocumento & ","
            SelectCmd &= "'" & Utility.ValidateString(DescrizioneAllegato, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            SelectCmd &= "'" & Predefinito.ToLower & "',"
            SelectCmd &= "'" & Utility.ValidateString(TipoDocumento, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            SelectCmd &= "'" & Utility.ValidateString(TipoImmagine, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            SelectCmd &= "'" & VisualizzaSulWeb.ToString.ToLower & "',"
            SelectCmd &= "'" & Utility.ValidateString(CriterioPubblicazione, TelnoVan.TelnoVan.MatchType.SqlString) & "')"

            DBcommand = New OdbcCommand(SelectCmd, DBdata, DBdataTran)
            Dim Inserito As Integer = DBcommand.ExecuteNonQuery
            ' Exactly one row must be inserted; any other count is treated as failure.
            If Inserito <> 1 Then
                Throw New Exception("er_inseriscirigaallegato")
            Else
                If MultiLingua Then
                    Dim FunzioniLingue As New FunzioniLingue(Login)
                    'setto la chiave delle descrizione multilingua
                    Dim ListaDescrizioni As New ArrayList
                    ' Each description receives the new attachment key, and the updated element is
                    ' what goes into ListaDescrizioni, so the inserted rows carry the key whether
                    ' StrutturaLingua is a class or a structure. A Nothing DescrizioniInLingua
                    ' makes For Each throw, which returns -1.
                    For Each Descrizione As FunzioniLingue.StrutturaLingua In DescrizioniInLingua
                        Descrizione.Codice = CodiceAlleg
                        ListaDescrizioni.Add(Descrizione)
                    Next
                    ' The descriptions are written in the same transaction, so they are discarded
                    ' together with the row on rollback.
                    If Not FunzioniLingue.InserisciValori(DBdata, DBdataTran, "an_prod_all_desc", ListaDescrizioni, True) Then
                        Throw New Exception("er_inserisciallegato")
                    End If
                End If
            End If
            InserisciRigaAllegato = CodiceAlleg
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Deletes an attachment in its own pair of transactions and returns True only when both
    ''' commits have run.
    ''' </summary>
    Public Function EliminaAllegato(ByVal Chiave As String, ByVal MultiLingua As Boolean, ByVal RiallineaProdDaGriglia As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim myTran As OdbcTransaction = Nothing
        Dim DBarchivio As New OdbcConnection
        Dim myTranArchivio As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            myTran = DBdata.BeginTransaction
            DBarchivio.ConnectionString = Login.DBArchivioString
            DBarchivio.Open()
            myTranArchivio = DBarchivio.BeginTransaction
            'elimina allegato senza commit della transazione
            If Not EliminaAllegato(DBdata, myTran, DBarchivio, myTranArchivio, Chiave, MultiLingua, RiallineaProdDaGriglia) Then
                Throw New Exception("er_ElimiaAllegato_" & Chiave)
            Else
                ' Same order as InserisciAllegato: the company transaction is committed and
                ' cleared before the archive one is committed.
                myTran.Commit()
                myTran = Nothing
                myTranArchivio.Commit()
                DBdata.Close()
                DBarchivio.Close()
                Return True
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If myTran IsNot Nothing Then myTran.Rollback()
            If myTranArchivio IsNot Nothing Then myTranArchivio.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBarchivio.State <> ConnectionState.Closed Then DBarchivio.Close()
        End Try
    End Function
    'elimina allegato senza commit delle transazioni
    Public Function EliminaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal Chiave As String, ByVal MultiLingua As Boolean, ByVal RiallineaProdDaGriglia As Boolean) As Boolean
        ' Reads the attachment before deleting it, because its document code, product code, type
        ' and default flag are all needed after the row is gone. Chiave is a String passed to an
        ' Integer parameter, so a non-numeric key throws and returns False.
        Try
            'RECUPERO IL CODICEDOCUMENTO D.ELL'ALLEGATO AL PROD
            Dim AllegatoProdotto As AllegatoProdotto = RecuperaAllegato(DBdata, DBdataTran, Chiave)
            ' A key with no matching row gives a record whose Chiave is not positive, and the
            ' method stops before deleting anything.
            If AllegatoProdotto.Chiave <= 0 Then
                Throw New Exception("er_RecuperaAllegato_" & Chiave)
            End If
            Dim Condizioni As New System.Collections.Specialized.StringCollection
            Condizioni.Add("DITTA='" & Login.Azienda & "'")
            Condizioni.Add("CHIAVE='" & Chiave & "'")
            Dim nRecord As Integer
            ' At least one row must be deleted; otherwise the key vanished between the read and
            ' the delete.
            nRecord = Utility.DeleteRecord(DBdata, DBdataTran, "an_prod_all", Condizioni, True)
            If nRecord <= 0 Then
                Throw New Exception("er_EliminaAllegato_" & Chiave)
            End If
            'ELIMINO IL FILE COINVOLTO 
            Dim FunzioniDocumentale As New FunzioniDocumentale(Login)
            ' The stored document is removed only after its row is deleted, within the same
            ' transactions, so both disappear or neither does once the caller commits or rolls
            ' back.
            If Not FunzioniDocumentale.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, AllegatoProdotto.CodiceDocumento) Then
                Throw New Exception("er_EliminaFile_" & AllegatoProdotto.CodiceDocumento)
            End If
            'se la descrizione è multilingua elimino ache tutti gli altri valori nelle altre lingue
            If MultiLingua Then
                Dim FunLingue As New FunzioniLingue(Login)
                ' The result of the translation delete is not checked, so an attachment without
                ' translations does not fail here.
                FunLingue.EliminaValore(DBdata, DBdataTran, "an_prod_all_desc", Chiave, True)
            End If

            '------------ SERVE PER CONTROLLARE CHE CI SIA ALMENO 1 IMMAGINE PREDEFINITA 
            If AllegatoProdotto.TipoDocumento = "IMMAGINE" AndAlso AllegatoProdotto.Predefinito Then
                ' When the deleted attachment was the default image, the remaining image with the
                ' highest CHIAVE in the same product and image type becomes the new default; with
                ' no images left MAX returns null and nothing is flagged.
                Dim Sel As String = "SELECT MAX(CHIAVE) FROM an_prod_all WHERE DITTA='" & Login.Azienda & "'" & " AND  CODICEPRODOTTO=? AND TIPODOCUMENTO=? AND TIPOIMMAGINE=?"
                Dim DBcommand As New OdbcCommand(Sel, DBdata, DBdataTran)
                DBcommand.Parameters.AddWithValue("CODICEPRODOTTO", If(AllegatoProdotto.CodiceProdotto, ""))
                DBcommand.Parameters.AddWithValue("TIPODOCUMENTO", If(AllegatoProdotto.TipoDocumento, ""))
                DBcommand.Parameters.AddWithValue("TIPOIMMAGINE", If(AllegatoProdotto.TipoImmagine, ""))
                Dim CodiceAll As String = DBcommand.ExecuteScalar & ""
                ' ExecuteScalar followed by & "" turns a null MAX into "", which marks an empty
                ' group.
                If If(CodiceAll, "").Trim() <> "" Then
                    Dim Condizioni2 As New System.Collections.Specialized.StringCollection
                    Condizioni2.Add("DITTA='" & Login.Azienda & "'")
                    Condizioni2.Add("CHIAVE=" & Integer.Parse(CodiceAll))
                    ' Exactly one row must take the flag, because the key identifies a single
                    ' attachment.
                    If Utility.SetFlag(DBdata, DBdataTran, "an_prod_all", "true", "PREDEFINITO", Condizioni2) <> 1 Then
                        Throw New Exception("er_eliminaallegato")
                    End If
                End If
            End If
            '--------------------------------------

            'infine rilancio il riallineaemnto degli allegati del padre nella griglia dei figli
            If RiallineaProdDaGriglia Then
                ' The product code comes from the record read earlier, since the deleted row can
                ' no longer be queried.
                If Not RiallineaAllegatiProdDaGriglia(DBdata, DBdataTran, DBArchivio, DBArchivioTran, AllegatoProdotto.CodiceProdotto, MultiLingua) Then Throw New Exception("er_RiallineaAllegatiProdDaGriglia")
            End If
            'tutto ok torno true
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates an attachment in its own pair of transactions; ChiaveDocumento, Tipo, Numero and
    ''' Data are forwarded to the transactional overload, which receives the open connections.
    ''' </summary>
    Public Function ModificaAllegato(ByVal Chiave As String, ByVal Descrizione As String, ByVal MultiLingua As Boolean, ByVal ArrayDescrizioniInLingua As ArrayList, ByVal Predefinito As Boolean, ByVal VisualizzaSulWeb As Boolean, ByVal CriterioPubblicazione As String, ByVal RiallineaProdDaGriglia As Boolean, ByVal ChiaveDocumento As Integer, ByVal Tipo As String, ByVal Numero As String, ByVal Data As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim myTran As OdbcTransaction = Nothing
        Dim DBarchivio As New OdbcConnection
        Dim myTranArchivio As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            myTran = DBdata.BeginTransaction
            DBarchivio.ConnectionString = Login.DBArchivioString
            DBarchivio.Open()
            myTranArchivio = DBarchivio.BeginTransaction

            ' The inner overload is called with both transactions open and is expected not to
            ' commit them itself.
            If Not ModificaAllegato(DBdata, myTran, DBarchivio, myTranArchivio, Chiave, Descrizione, MultiLingua, ArrayDescrizioniInLingua, Predefinito, VisualizzaSulWeb, CriterioPubblicazione, RiallineaProdDaGriglia, ChiaveDocumento, Tipo, Numero, Data) Then
                Throw New Exception("er_ModificaAllegato")
            Else
                ' Unlike the insert and delete wrappers, the archive transaction is committed and
                ' cleared first, so a failure in the company commit rolls back only the company
                ' transaction.
                myTranArchivio.Commit()
                myTranArchivio = Nothing
                DBarchivio.Close()
                myTran.Commit()
                DBdata.Close()
                Return True
            End If

        Catch ex As Exception
            ' Both rollbacks run before logging, and each is skipped when its transaction is
            ' Nothing, which happens if it was never started or was already committed and cleared.
            If myTran IsNot Nothing Then myTran.Rollback()
            If myTranArchivio IsNot Nothing Then myTranArchivio.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBarchivio.State <> ConnectionState.Closed Then DBarchivio.Close()
        End Try
    End Function

#End Region


End Class
