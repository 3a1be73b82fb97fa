' Works out which movement-block setting applies to an element or a product for a given business
' function, and reads and inserts rows of the pw_notifiche table as Notifica structures. The
' notification methods come in layers: the overloads without a connection open their own from
' Login.DBAziendaString, the connection-only overloads pass Nothing as the transaction, and the
' overload taking both builds the OdbcCommand, fills a DataTable and turns each row into a
' Notifica through RiempiStrutturaNotifica. Every method catches its own exceptions, logs them
' with Utility.LogRecord under Login.Utente and returns Nothing, -1 or a block value of -1, so
' callers must test the return value rather than expect an exception. InserisciNotifica wraps the
' insert in a transaction that is committed only when a positive key comes back.
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports PWKernel.FileManager
Imports PWKernel.PWPasswordManager
Imports PWKernel.MailInterface
Imports PWKernel.SmtpMailAccount
Imports System.Web.UI.WebControls
Imports System.Math
Imports System.Web.UI
Imports Ionic.Zip
Imports Siberix.ReportWriter
Imports OfficeOpenXml
Imports OfficeOpenXml.Drawing
Imports OfficeOpenXml.Style
Imports System.IO
Partial Public Class FunzioniPegasoWeb

    ''' <summary>
    ''' Loads the block data for CodiceDaControllare on the given connection and transaction, then
    ''' picks the field that matches Funzione. The result stays 0 when Soggetto is neither Elemento
    ''' nor Prodotto, when no record is found, or when Funzione has no case for that subject: OrdPrz
    ''' exists only for products, and CnsParRow, CnsParOrd, OrdinDDT and DDTinFat exist only for
    ''' elements. Any exception is logged and gives -1, so callers must tell -1 apart from 0 and
    ''' from real settings.
    ''' </summary>
    Public Function RecuperaBlkDaControllareDaSoggettoFunzione(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Soggetto As FunzioniPegasoWeb.BloccoMov_Soggetto, ByVal Funzione As FunzioniPegasoWeb.BloccoMov_Funzione, ByVal CodiceDaControllare As String) As TelnoVan.TelnoVan.TipoBloccoMov
        Try
            ' Starting at 0 is what every unmatched path returns, so this default must not collide
            ' with a meaningful block setting when the enum is changed.
            Dim blk As TelnoVan.TelnoVan.TipoBloccoMov = 0
            If Soggetto = FunzioniPegasoWeb.BloccoMov_Soggetto.Elemento Then
                Dim myFelemento As New FunzioniElementi(Login)
                ' Both the connection and the transaction are handed to the element lookup, so the
                ' read runs inside the caller's transaction when one is given.
                Dim parametriFinanziari As FunzioniElementi.ParametriFinanziari = myFelemento.PrelevaAnagraficaParametriFinanziariDaElemento(DBData, DBDataTran, CodiceDaControllare)
                ' A Codice of 0 or less is read as element not found, and the method then returns
                ' the default 0.
                If parametriFinanziari.Codice > 0 Then
                    Select Case Funzione
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.OffVen
                            blk = parametriFinanziari.BlkOffVen
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.OrdVen
                            blk = parametriFinanziari.BlkOrdVen
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.AllVen
                            blk = parametriFinanziari.BlkAllVen
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.DDTVen
                            blk = parametriFinanziari.BlkDDTVen
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.FatVen
                            blk = parametriFinanziari.BlkFatVen
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.FatPro
                            blk = parametriFinanziari.BlkFatPro
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.NotCre
                            blk = parametriFinanziari.BlkNotCre
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.OrdTer
                            blk = parametriFinanziari.BlkOrdTer
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.OrdAcq
                            blk = parametriFinanziari.BlkOrdAcq
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.DDTTra
                            blk = parametriFinanziari.BlkDDTTra
                        ' These four functions exist only in the element branch; asking for them
                        ' with Soggetto = Prodotto returns 0.
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.CnsParRow
                            blk = parametriFinanziari.BlkCnsParRow
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.CnsParOrd
                            blk = parametriFinanziari.BlkCnsParOrd
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.OrdinDDT
                            blk = parametriFinanziari.BlkOrdinDDT
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.DDTinFat
                            blk = parametriFinanziari.BlkDDTinFat
                    End Select
                End If
            ElseIf Soggetto = FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto Then
                ' A FunzioniProdotti instance is built for each call, with the same Login as this
                ' class.
                Dim myFProdotti As New FunzioniProdotti(Login)
                Dim blksProdotto As FunzioniProdotti.BloccoMovProdotto = myFProdotti.RecuperaBloccoMovProdotto(DBData, DBDataTran, CodiceDaControllare)
                ' An empty product code means no product was found. VB string comparison treats
                ' Nothing as equal to "", so a Nothing code also ends here.
                If blksProdotto.CodiceProdotto <> "" Then
                    Select Case Funzione
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.OffVen
                            blk = blksProdotto.BlkOffVen
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.OrdVen
                            blk = blksProdotto.BlkOrdVen
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.AllVen
                            blk = blksProdotto.BlkAllVen
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.DDTVen
                            blk = blksProdotto.BlkDDTVen
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.FatVen
                            blk = blksProdotto.BlkFatVen
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.FatPro
                            blk = blksProdotto.BlkFatPro
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.NotCre
                            blk = blksProdotto.BlkNotCre
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.OrdTer
                            blk = blksProdotto.BlkOrdTer
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.OrdAcq
                            blk = blksProdotto.BlkOrdAcq
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.DDTTra
                            blk = blksProdotto.BlkDDTTra
                        ' OrdPrz is handled only for products; with Soggetto = Elemento it falls
                        ' through and 0 is returned.
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.OrdPrz
                            blk = blksProdotto.BlkOrdPrz
                    End Select
                End If
            End If
            Return blk
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return CType(-1, TelnoVan.TelnoVan.TipoBloccoMov)
        End Try
    End Function

    ''' <summary>
    ''' Does the same mapping as the overload above, but on data the caller has already loaded, so
    ''' no database access happens. ObjDaControllare must be a ParametriFinanziari when Soggetto is
    ''' Elemento and a BloccoMovProdotto when it is Prodotto. Any other type makes CType throw, and
    ''' the Catch turns that into -1. Both Select blocks must stay in step with the other overload,
    ''' or the two will return different blocks for the same function.
    ''' </summary>
    Public Function RecuperaBlkDaControllareDaSoggettoFunzione(ByVal Soggetto As FunzioniPegasoWeb.BloccoMov_Soggetto, ByVal Funzione As FunzioniPegasoWeb.BloccoMov_Funzione, ByVal ObjDaControllare As Object) As TelnoVan.TelnoVan.TipoBloccoMov
        Try
            Dim blk As TelnoVan.TelnoVan.TipoBloccoMov = 0
            If Soggetto = FunzioniPegasoWeb.BloccoMov_Soggetto.Elemento Then
                ' CType here raises InvalidCastException when the caller passes the wrong
                ' structure for the subject; that exception is logged and the method returns -1.
                Dim parametriFinanziari As FunzioniElementi.ParametriFinanziari = CType(ObjDaControllare, FunzioniElementi.ParametriFinanziari)
                If parametriFinanziari.Codice > 0 Then
                    Select Case Funzione
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.OffVen
                            blk = parametriFinanziari.BlkOffVen
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.OrdVen
                            blk = parametriFinanziari.BlkOrdVen
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.AllVen
                            blk = parametriFinanziari.BlkAllVen
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.DDTVen
                            blk = parametriFinanziari.BlkDDTVen
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.FatVen
                            blk = parametriFinanziari.BlkFatVen
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.FatPro
                            blk = parametriFinanziari.BlkFatPro
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.NotCre
                            blk = parametriFinanziari.BlkNotCre
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.OrdTer
                            blk = parametriFinanziari.BlkOrdTer
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.OrdAcq
                            blk = parametriFinanziari.BlkOrdAcq
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.DDTTra
                            blk = parametriFinanziari.BlkDDTTra
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.CnsParRow
                            blk = parametriFinanziari.BlkCnsParRow
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.CnsParOrd
                            blk = parametriFinanziari.BlkCnsParOrd
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.OrdinDDT
                            blk = parametriFinanziari.BlkOrdinDDT
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.DDTinFat
                            blk = parametriFinanziari.BlkDDTinFat
                    End Select
                End If
            ElseIf Soggetto = FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto Then
                Dim blksProdotto As FunzioniProdotti.BloccoMovProdotto = CType(ObjDaControllare, FunzioniProdotti.BloccoMovProdotto)
                If blksProdotto.CodiceProdotto <> "" Then
                    Select Case Funzione
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.OffVen
                            blk = blksProdotto.BlkOffVen
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.OrdVen
                            blk = blksProdotto.BlkOrdVen
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.AllVen
                            blk = blksProdotto.BlkAllVen
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.DDTVen
                            blk = blksProdotto.BlkDDTVen
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.FatVen
                            blk = blksProdotto.BlkFatVen
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.FatPro
                            blk = blksProdotto.BlkFatPro
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.NotCre
                            blk = blksProdotto.BlkNotCre
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.OrdTer
                            blk = blksProdotto.BlkOrdTer
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.OrdAcq
                            blk = blksProdotto.BlkOrdAcq
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.DDTTra
                            blk = blksProdotto.BlkDDTTra
                        Case FunzioniPegasoWeb.BloccoMov_Funzione.OrdPrz
                            blk = blksProdotto.BlkOrdPrz
                    End Select
                End If
            End If
            Return blk
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return CType(-1, TelnoVan.TelnoVan.TipoBloccoMov)
        End Try
    End Function

    'Restituisce una struttura di tipo Notifica da un generico oggetto valorizzabile con una query sql
    Public Function RiempiStrutturaNotifica(ByVal RigheDati As IEnumerator) As FunzioniPegasoWeb.Notifica
        ' Reads only the row the enumerator currently points at, so the caller must already have
        ' called MoveNext and got True. Current is read late-bound by column name, which works for
        ' the DataRow values given by DataTable.Rows.GetEnumerator. A missing column throws, and
        ' the method then logs the error and returns Nothing, so lists built from it can hold
        ' Nothing entries.
        Try
            Dim myNotifica = New FunzioniPegasoWeb.Notifica
            myNotifica.Ditta = RigheDati.Current("DITTA")
            myNotifica.Chiave = RigheDati.Current("CHIAVE")
            myNotifica.KOrigine = RigheDati.Current("KORIGINE")
            myNotifica.ProgrammaOrigine = RigheDati.Current("PROGRAMMAORIGINE")
            myNotifica.TitoloNotifica = RigheDati.Current("TITOLONOTIFICA")
            myNotifica.DescNotifica = RigheDati.Current("DESCNOTIFICA")
            myNotifica.Link = RigheDati.Current("LINK")
            myNotifica.UtenteNotifica = RigheDati.Current("UTENTENOTIFICA")
            ' Only the three date columns are checked for DBNull; when one is null, the field
            ' keeps the value a new Notifica starts with.
            If RigheDati.Current("DATAORANOTIFICA") IsNot System.DBNull.Value Then
                myNotifica.DataOraNotifica = RigheDati.Current("DATAORANOTIFICA")
            End If
            If RigheDati.Current("DATAORANOTIFICAORIGINALE") IsNot System.DBNull.Value Then
                myNotifica.DataOraNotificaOriginale = RigheDati.Current("DATAORANOTIFICAORIGINALE")
            End If
            If RigheDati.Current("DATACREAZIONE") IsNot System.DBNull.Value Then
                myNotifica.DataCreazione = RigheDati.Current("DATACREAZIONE")
            End If
            myNotifica.UserCreazione = RigheDati.Current("USERCREAZIONE")
            myNotifica.Letto = RigheDati.Current("LETTO")
            myNotifica.Consegnato = RigheDati.Current("CONSEGNATO")
            myNotifica.Pinned = RigheDati.Current("PINNED")
            myNotifica.SendMail = RigheDati.Current("SENDMAIL")
            myNotifica.Mostrata = RigheDati.Current("MOSTRATA")
            myNotifica.Tipo = RigheDati.Current("TIPO")
            Return myNotifica
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    'Restituisce la notifica in base a Ditta, Chiave e Programma origine
    Public Function RecuperaNotifica(ByVal Ditta As String, ByVal Chiave As Integer, ByVal Programma As String) As FunzioniPegasoWeb.Notifica
        ' Owns its connection: it opens it, runs the query without a transaction and closes it.
        ' The Finally closes it again if an exception left it open.
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim myRet As FunzioniPegasoWeb.Notifica = RecuperaNotifica(DBData, Nothing, Ditta, Chiave, Programma)
            DBData.Close()
            Return myRet
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    'Restituisce la notifica in base a Ditta, Chiave e Programma origine
    Public Function RecuperaNotifica(ByRef DBdata As Odbc.OdbcConnection, ByVal Ditta As String, ByVal Chiave As Integer, ByVal Programma As String) As FunzioniPegasoWeb.Notifica
        ' Uses the caller's open connection and leaves it open; the caller keeps ownership and
        ' must close it.
        Try
            Return RecuperaNotifica(DBdata, Nothing, Ditta, Chiave, Programma)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    'Restituisce la notifica in base a Ditta, Chiave e Programma origine
    Public Function RecuperaNotifica(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Ditta As String, ByVal Chiave As Integer, ByVal Programma As String) As FunzioniPegasoWeb.Notifica
        Try
            ' ODBC parameters are positional: the three AddWithValue calls below must stay in the
            ' same order as the three ? markers, and the "?" names play no part.
            Dim SqlQry As String = "SELECT * FROM pw_notifiche WHERE DITTA = ? AND CHIAVE=? AND PROGRAMMAORIGINE=?"
            Dim DbCommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCommand = New Odbc.OdbcCommand(SqlQry, DBdata)
            Else
                DbCommand = New Odbc.OdbcCommand(SqlQry, DBdata, DBdataTran)
            End If
            ' A Nothing company or program is turned into "", so the query compares against an
            ' empty string rather than binding a null parameter.
            DbCommand.Parameters.AddWithValue("?", If(Ditta, ""))
            DbCommand.Parameters.AddWithValue("?", Chiave)
            DbCommand.Parameters.AddWithValue("?", If(Programma, ""))
            Dim MyAdapter As New Odbc.OdbcDataAdapter(DbCommand)
            Dim MyDataset As New DataTable    'Definisco la tabella
            MyAdapter.Fill(MyDataset)          'Valorizzo la tabella
            Dim objEnum = MyDataset.Rows.GetEnumerator   'Creo un'enumerazione degli elementi della tabella
            ' With no matching row the method returns this empty Notifica, not Nothing. Nothing
            ' means only that an error occurred, so callers must check a field such as Chiave to
            ' detect not found.
            Dim myNotifica = New FunzioniPegasoWeb.Notifica
            While objEnum.MoveNext
                ' Each matching row overwrites the previous one, so if several rows match, the
                ' last one read is returned.
                myNotifica = RiempiStrutturaNotifica(objEnum)
            End While
            Return myNotifica
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    'Restituisce le notifiche per notificare all'utente un aggiornamento o notifica specifica sul portale
    Public Function RecuperaNotificheDaMostrare() As ArrayList
        ' Same open, delegate and close pattern as the standalone RecuperaNotifica, with the
        ' Finally guarding the failure paths.
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim myRet As ArrayList = RecuperaNotificheDaMostrare(DBdata, Nothing)
            DBdata.Close()
            Return myRet
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    'Restituisce le notifiche per notificare all'utente un aggiornamento o notifica specifica sul portale
    Public Function RecuperaNotificheDaMostrare(ByRef DBdata As Odbc.OdbcConnection) As ArrayList
        ' Uses the caller's open connection without a transaction and leaves it open.
        Try
            Return RecuperaNotificheDaMostrare(DBdata, Nothing)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    'Restituisce le notifiche per notificare all'utente un aggiornamento o notifica specifica sul portale
    Public Function RecuperaNotificheDaMostrare(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction) As ArrayList
        Try
            ' Keeps only notifications for the logged-in user that have an empty or null STATO,
            ' are unread (LETTO = 0), are not yet shown (MOSTRATA = 0), and whose scheduled time
            ' has been reached.
            Dim SqlQry As String = "SELECT * FROM pw_notifiche"
            SqlQry = SqlQry & " WHERE (STATO IS NULL OR STATO = '')"
            SqlQry = SqlQry & " AND LETTO = 0 AND MOSTRATA = 0 AND UTENTENOTIFICA = ?"
            ' The current time is written into the SQL text by Utility.SQL_InsDateTime instead of
            ' being bound. It is the web server's local clock, not the database's, so a
            ' notification scheduled for 10:00 appears only once this process reads 10:00 or
            ' later.
            SqlQry = SqlQry & " AND DATAORANOTIFICA <=" & Utility.SQL_InsDateTime(Date.Now)

            Dim DbCommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCommand = New Odbc.OdbcCommand(SqlQry, DBdata)
            Else
                DbCommand = New Odbc.OdbcCommand(SqlQry, DBdata, DBdataTran)
            End If
            ' The only bound parameter is the user, and it comes from Login.Utente, not from an
            ' argument; a Nothing user becomes "".
            DbCommand.Parameters.AddWithValue("?", If(Login.Utente, ""))
            Dim MyAdapter As New Odbc.OdbcDataAdapter(DbCommand)
            Dim MyDataset As New DataTable    'Definisco la tabella
            MyAdapter.Fill(MyDataset)          'Valorizzo la tabella
            Dim objEnum = MyDataset.Rows.GetEnumerator   'Creo un'enumerazione degli elementi della tabella
            ' Holds Notifica values in an untyped ArrayList. It is empty when nothing matches, and
            ' the method returns Nothing only when an error occurs.
            Dim myNotificheRitorno As New ArrayList
            While objEnum.MoveNext
                myNotificheRitorno.Add(RiempiStrutturaNotifica(objEnum))
            End While
            Return myNotificheRitorno
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    'Restituisce le notifiche per utente da un certo Datetime data di creazione
    Public Function RecuperaNotifichePerUtente(ByVal Utente As String, ByVal DataInserimentoDa As DateTime) As Generic.List(Of FunzioniPegasoWeb.Notifica)
        ' Same open, delegate and close pattern as the other standalone overloads; it returns
        ' Nothing on error.
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim myRet As Generic.List(Of FunzioniPegasoWeb.Notifica) = RecuperaNotifichePerUtente(DBData, Nothing, Utente, DataInserimentoDa)
            DBData.Close()
            Return myRet
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    'Restituisce le notifiche per utente da un certo Datetime data di creazione
    Public Function RecuperaNotifichePerUtente(ByRef DBdata As Odbc.OdbcConnection, ByVal Utente As String, ByVal DataInserimentoDa As DateTime) As Generic.List(Of FunzioniPegasoWeb.Notifica)
        ' Uses the caller's open connection without a transaction and leaves it open.
        Try
            Return RecuperaNotifichePerUtente(DBdata, Nothing, Utente, DataInserimentoDa)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    'Restituisce le notifiche per utente da un certo Datetime data di creazione
    Public Function RecuperaNotifichePerUtente(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Utente As String, ByVal DataInserimentoDa As DateTime) As Generic.List(Of FunzioniPegasoWeb.Notifica)
        Try
            ' Unlike RecuperaNotificheDaMostrare, this query does not filter on MOSTRATA, so
            ' notifications that were already shown but are still unread are included. The user is
            ' the argument, not the logged-in user.
            Dim SqlQry As String = "SELECT * FROM pw_notifiche"
            SqlQry = SqlQry & " WHERE (STATO IS NULL OR STATO = '') AND LETTO = 0"
            ' The user value is written into the SQL text between quotes after
            ' Utility.ValidateString, rather than bound as a parameter as in the other queries.
            SqlQry = SqlQry & " AND UTENTENOTIFICA = '" & Utility.ValidateString(Utente, CType(4, TelnoVan.TelnoVan.MatchType)) & "'"
            ' Date.MinValue switches the creation-date bound off. For example, passing
            ' Date.MinValue returns every unread due notification for the user, while passing
            ' today at 00:00 keeps only those with DATACREAZIONE from today on.
            If DataInserimentoDa <> Date.MinValue Then
                SqlQry = SqlQry & " AND DATACREAZIONE >=" & Utility.SQL_InsDateTime(DataInserimentoDa)
            End If
            ' The upper bound on DATAORANOTIFICA always applies, so notifications scheduled in the
            ' future are never returned here.
            SqlQry = SqlQry & " AND DATAORANOTIFICA <=" & Utility.SQL_InsDateTime(Date.Now)
            Dim DbCommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCommand = New Odbc.OdbcCommand(SqlQry, DBdata)
            Else
                DbCommand = New Odbc.OdbcCommand(SqlQry, DBdata, DBdataTran)
            End If
            Dim MyAdapter As New Odbc.OdbcDataAdapter(DbCommand)
            Dim MyDataset As New DataTable    'Definisco la tabella
            MyAdapter.Fill(MyDataset)          'Valorizzo la tabella
            Dim objEnum = MyDataset.Rows.GetEnumerator   'Creo un'enumerazione degli elementi della tabella
            ' A typed list of Notifica; it is empty when nothing matches, and an entry can be
            ' Nothing if mapping that row failed.
            Dim myNotificheRitorno As New Generic.List(Of FunzioniPegasoWeb.Notifica)
            While objEnum.MoveNext
                myNotificheRitorno.Add(RiempiStrutturaNotifica(objEnum))
            End While
            Return myNotificheRitorno
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and transaction, delegates the insert to the overload that takes
    ''' them, and commits only when that overload returns a positive key. It returns the new key, or
    ''' -1 after rolling back and logging. Tipo defaults to Generica, and Letto and Mostrata default
    ''' to False, so a new notification is picked up by RecuperaNotificheDaMostrare once its
    ''' DataOraNotifica has passed.
    ''' </summary>
    Public Function InserisciNotifica(ByVal TitoloNotifica As String, ByVal DescNotifica As String, ByVal UtenteNotifica As String, ByVal DataOraNotifica As Date _
                              , ByVal KOrigine As String, ByVal ProgrammaOrigine As String, ByVal Link As String, ByVal SendMail As FunzioniPegasoWeb.SendMail _
                              , Optional ByVal Tipo As FunzioniPegasoWeb.TipoNotifica = FunzioniPegasoWeb.TipoNotifica.Generica _
                              , Optional ByVal Letto As Boolean = False, Optional ByVal Mostrata As Boolean = False) As Integer
        Dim DBAzienda As New Odbc.OdbcConnection
        Dim DBAziendaTran As Odbc.OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction()
            Dim Chiave As Integer = InserisciNotifica(DBAzienda, DBAziendaTran, TitoloNotifica, DescNotifica, UtenteNotifica, DataOraNotifica, KOrigine, ProgrammaOrigine, Link, SendMail, Tipo, Letto, Mostrata)
            ' A key of 0 or less is treated as a failed insert; throwing sends control to the
            ' Catch, so the transaction is rolled back rather than committed.
            If Chiave <= 0 Then Throw New Exception("Er_Insert")
            DBAziendaTran.Commit()
            DBAzienda.Close()
            Return Chiave
        Catch Err As Exception
            ' The transaction is still Nothing when Open or BeginTransaction failed, and in that
            ' case there is nothing to roll back.
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            Utility.LogRecord(Err, Login.Utente)
            Return -1
        Finally
            ' On success the connection is already closed after the commit; this Close covers the
            ' paths where an exception left it open.
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

End Class
