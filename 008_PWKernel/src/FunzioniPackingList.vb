' Reads and writes packing list header rows in the dt_pklist_head table over ODBC, using the
' company connection string held in the login structure. Each lookup comes as three overloads: one
' opens and closes its own connection, one reuses a caller's connection, and one also takes a
' transaction. The first two delegate to the third, which fills a DataTable and maps a row through
' RiempiStrutturaTestataPackingList. Inserting is layered the same way: the standalone overload
' owns the connection and transaction, while the transactional overload writes the row through
' InserisciTestataPackingList_Dati, optionally adds notes, and checks that a "PKLIST" document
' type exists. Errors are logged through Utility and returned as an empty header, Nothing, False
' or -1 instead of being thrown.
Imports System.Data.Odbc
Imports TelnoVan
Imports System.Globalization

Partial Public Class FunzioniPackingList
    ''' <summary>
    ''' Session data shared by every method: DBAziendaString opens connections, Utente tags log
    ''' records, and SessionID, ApplicazioneDelTab and Azienda are written into inserted rows.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Helper built from the same login in the constructor; used here for LogRecord in every Catch
    ''' block and for escaping the AS400 alias before it is concatenated into the INSERT.
    ''' </summary>
    Dim Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' LoginValue is typed Object and converted on assignment to the login structure, so passing
    ''' anything that is not that structure fails here rather than later.
    ''' </summary>
    Public Sub New(ByVal LoginValue As Object)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    ''' <summary>
    ''' Maps the row under the enumerator's cursor to a header structure, so the caller must already
    ''' have called MoveNext successfully. Columns are read by name from dt_pklist_head; if any read
    ''' or conversion fails, the error is logged and an empty header is returned instead of a partly
    ''' filled one.
    ''' </summary>
    Private Function RiempiStrutturaTestataPackingList(ByVal RigheDati As System.Collections.IEnumerator) As FunzioniPackingList.TestataPackingList
        Try
            Dim MioProfilo As New FunzioniPackingList.TestataPackingList

            MioProfilo.Chiave = RigheDati.Current("CHIAVE")
            MioProfilo.Numero = RigheDati.Current("NUMERO")
            MioProfilo.Data = RigheDati.Current("DATA")
            MioProfilo.ChiaveAllestimento = RigheDati.Current("CHIAVEALLESTIMENTO")
            MioProfilo.NumeroAllestimento = RigheDati.Current("NUMEROALLESTIMENTO")
            MioProfilo.DataAllestimento = RigheDati.Current("DATAALLESTIMENTO")
            ' TIPODDT holds the numeric value of the DDT type enum, as written at insert time, so
            ' CInt restores it.
            MioProfilo.TipoDDT = CInt(RigheDati.Current("TIPODDT"))
            MioProfilo.ChiaveDDT = RigheDati.Current("CHIAVEDDT")
            MioProfilo.NumeroDDT = RigheDati.Current("NUMERODDT")
            MioProfilo.DataDDT = RigheDati.Current("DATADDT")
            MioProfilo.Intestatario = RigheDati.Current("INTESTATARIO")
            MioProfilo.ClienteFatturazione = RigheDati.Current("CLIENTEFATTURAZIONE")
            MioProfilo.IndirizzoAlternativo = RigheDati.Current("INDIRIZZOALTERNATIVO")
            MioProfilo.TotaleColli = RigheDati.Current("TOTALECOLLI")
            MioProfilo.TotalePesoNetto = RigheDati.Current("TOTALEPESONETTO")
            MioProfilo.TotalePesoLordo = RigheDati.Current("TOTALEPESOLORDO")
            MioProfilo.TotalePallet = RigheDati.Current("TOTALEPALLET")
            MioProfilo.TotalePesoPallet = RigheDati.Current("TOTALEPESOPALLET")
            MioProfilo.TotaleVolume = RigheDati.Current("TOTALEVOLUME")
            MioProfilo.TotaleVolumeTeorico = RigheDati.Current("TOTVOLTEORICO")
            ' Blank or null values leave Stampato at its default; otherwise Boolean.Parse expects
            ' text such as "true" or "false", which matches the 'false' literal stored by
            ' InserisciTestataPackingList_Dati.
            If (RigheDati.Current("STAMPATO") & "").trim <> "" Then MioProfilo.Stampato = Boolean.Parse(RigheDati.Current("STAMPATO"))
            If (RigheDati.Current("CONFERMATO") & "").trim <> "" Then MioProfilo.Confermato = Boolean.Parse(RigheDati.Current("CONFERMATO"))
            ' INVIATO is stored as a number (0 on insert), so CBool turns 0 into False and any
            ' other number into True.
            MioProfilo.Inviato = CBool(RigheDati.Current("INVIATO"))
            MioProfilo.AliasAS400 = RigheDati.Current("ALIAS")

            Return MioProfilo

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return New FunzioniPackingList.TestataPackingList
        End Try
    End Function

    ''' <summary>
    ''' Recupera i dati relativi ad un Packing List da archivio
    ''' </summary>
    ''' <param name="ChiavePackingList">Chiave del Packing List da leggere</param>
    ''' <returns>Struttura Testata Packing List</returns>
    Public Function RecuperaPackingList(ByVal ChiavePackingList As Integer) As FunzioniPackingList.TestataPackingList

        ' Standalone lookup: the connection lives only for this call, and the Finally block closes
        ' it even when the open or the query throws.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Passes Nothing as the transaction so the three-argument overload builds a command
            ' without enlisting it.
            RecuperaPackingList = RecuperaPackingList(DBData, Nothing, ChiavePackingList)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' A connection failure returns Nothing, while a query failure inside the overload
            ' returns an empty header, so callers may receive either one when no data is
            ' available.
            RecuperaPackingList = Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' For callers who already hold a connection with no active transaction; its state is left as
    ''' the caller set it.
    ''' </summary>
    Public Function RecuperaPackingList(ByRef DBdata As OdbcConnection, _
                                        ByVal ChiavePackingList As Integer) As FunzioniPackingList.TestataPackingList
        Try
            RecuperaPackingList = RecuperaPackingList(DBdata, Nothing, ChiavePackingList)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Does the real lookup by primary key. The integer key is concatenated straight into the SQL,
    ''' so no quoting is needed.
    ''' </summary>
    Public Function RecuperaPackingList(ByRef DBdata As OdbcConnection, _
                                        ByRef DBdataTran As OdbcTransaction, _
                                        ByVal ChiavePackingList As Integer) As FunzioniPackingList.TestataPackingList
        Try
            Dim TestataPackingList As New FunzioniPackingList.TestataPackingList
            Dim MySqlTestataPackingList As String = "SELECT * FROM dt_pklist_head WHERE CHIAVE=" & ChiavePackingList
            Dim MyCommand As OdbcCommand = Nothing
            ' A command on a connection with a pending local transaction must be given that
            ' transaction or ADO.NET refuses to execute it, which is why this branch exists.
            If DBdataTran Is Nothing Then
                MyCommand = New OdbcCommand(MySqlTestataPackingList, DBdata)
            Else
                MyCommand = New OdbcCommand(MySqlTestataPackingList, DBdata, DBdataTran)
            End If
            Dim MyDataAdapter As New OdbcDataAdapter(MyCommand)
            Dim MydataReader As New DataTable
            ' Fill leaves an already open connection open and opens and closes a closed one
            ' itself, so the caller's connection state is preserved either way.
            MyDataAdapter.Fill(MydataReader)
            Dim RigheDati As System.Collections.IEnumerator = MydataReader.Rows.GetEnumerator
            ' Each matching row overwrites the previous result, so the last row wins. With no
            ' match, the empty header created above is returned, not Nothing.
            While RigheDati.MoveNext
                TestataPackingList = RiempiStrutturaTestataPackingList(RigheDati)
            End While

            Return TestataPackingList

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New FunzioniPackingList.TestataPackingList
        End Try
    End Function

    ''' <summary>
    ''' Recupera i dati relativi ad un Packing List da archivio, dalla chiave allestimento
    ''' </summary>
    ''' <param name="ChiaveAllestimento">Chiave dell'Allestimento del documento da cercare</param>
    ''' <returns>Struttura Testata Packing List</returns>
    Public Function RecuperaPackingListDaChiaveAllestimento(ByVal ChiaveAllestimento As Integer) As FunzioniPackingList.TestataPackingList

        ' Same standalone pattern as RecuperaPackingList, keyed by allestimento instead of by
        ' header key.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaPackingListDaChiaveAllestimento = RecuperaPackingListDaChiaveAllestimento(DBData, Nothing, ChiaveAllestimento)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaPackingListDaChiaveAllestimento = Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    Public Function RecuperaPackingListDaChiaveAllestimento(ByRef DBdata As OdbcConnection, _
                                                            ByVal ChiaveAllestimento As Integer) As FunzioniPackingList.TestataPackingList
        Try
            RecuperaPackingListDaChiaveAllestimento = RecuperaPackingListDaChiaveAllestimento(DBdata, Nothing, ChiaveAllestimento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Searches by CHIAVEALLESTIMENTO. There is no ORDER BY, so if several headers share one
    ''' allestimento, whichever row the database returns last is the one kept.
    ''' </summary>
    Public Function RecuperaPackingListDaChiaveAllestimento(ByRef DBdata As OdbcConnection, _
                                                            ByRef DBdataTran As OdbcTransaction, _
                                                            ByVal ChiaveAllestimento As Integer) As FunzioniPackingList.TestataPackingList
        Try
            Dim TestataPackingList As New FunzioniPackingList.TestataPackingList
            Dim MySqlTestataPackingList As String = "SELECT * FROM dt_pklist_head WHERE CHIAVEALLESTIMENTO=" & ChiaveAllestimento
            Dim MyCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                MyCommand = New OdbcCommand(MySqlTestataPackingList, DBdata)
            Else
                MyCommand = New OdbcCommand(MySqlTestataPackingList, DBdata, DBdataTran)
            End If
            Dim MyDataAdapter As New OdbcDataAdapter(MyCommand)
            Dim MydataReader As New DataTable
            MyDataAdapter.Fill(MydataReader)
            Dim RigheDati As System.Collections.IEnumerator = MydataReader.Rows.GetEnumerator
            ' No match yields an empty header; several matches yield the last row read.
            While RigheDati.MoveNext
                TestataPackingList = RiempiStrutturaTestataPackingList(RigheDati)
            End While

            Return TestataPackingList

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New FunzioniPackingList.TestataPackingList
        End Try
    End Function

    ''' <summary>
    ''' Recupera i dati relativi ad un Packing List da archivio, dalla chiave DDT
    ''' </summary>
    ''' <param name="ChiaveDDT">Chiave del DDT collegato al Packing List da cercare</param>
    ''' <param name="TipoDDT">Tipo del DDT collegato al Packing List da cercare</param>
    ''' <returns>Struttura Testata Packing List</returns>
    Public Function RecuperaPackingListDaChiaveDDT(ByVal ChiaveDDT As Integer, ByVal TipoDDT As TelnoVan.TelnoVan.TipoDDT) As FunzioniPackingList.TestataPackingList

        ' Standalone lookup by linked DDT; opens and closes its own connection and returns Nothing
        ' if the connection step fails.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaPackingListDaChiaveDDT = RecuperaPackingListDaChiaveDDT(DBData, Nothing, ChiaveDDT, TipoDDT)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaPackingListDaChiaveDDT = Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    Public Function RecuperaPackingListDaChiaveDDT(ByRef DBdata As OdbcConnection, _
                                                   ByVal ChiaveDDT As Integer, _
                                                   ByVal TipoDDT As TelnoVan.TelnoVan.TipoDDT) As FunzioniPackingList.TestataPackingList
        Try
            RecuperaPackingListDaChiaveDDT = RecuperaPackingListDaChiaveDDT(DBdata, Nothing, ChiaveDDT, TipoDDT)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up the header through the DDT it is linked to. Key and type must both match, because
    ''' the same DDT key can occur under different DDT types.
    ''' </summary>
    Public Function RecuperaPackingListDaChiaveDDT(ByRef DBdata As OdbcConnection, _
                                                   ByRef DBdataTran As OdbcTransaction, _
                                                   ByVal ChiaveDDT As Integer, _
                                                   ByVal TipoDDT As TelnoVan.TelnoVan.TipoDDT) As FunzioniPackingList.TestataPackingList
        Try
            Dim TestataPackingList As New FunzioniPackingList.TestataPackingList
            Dim MySqlTestataPackingList As String = "SELECT * FROM dt_pklist_head WHERE "
            MySqlTestataPackingList &= " CHIAVEDDT=" & ChiaveDDT
            ' Concatenating a VB enum converts it to its underlying number, which is the same form
            ' used by the INSERT and read back with CInt.
            MySqlTestataPackingList &= " AND TIPODDT=" & TipoDDT
            Dim MyCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                MyCommand = New OdbcCommand(MySqlTestataPackingList, DBdata)
            Else
                MyCommand = New OdbcCommand(MySqlTestataPackingList, DBdata, DBdataTran)
            End If
            Dim MyDataAdapter As New OdbcDataAdapter(MyCommand)
            Dim MydataReader As New DataTable
            MyDataAdapter.Fill(MydataReader)
            Dim RigheDati As System.Collections.IEnumerator = MydataReader.Rows.GetEnumerator
            ' As in the other lookups, the last matching row wins, and no match gives an empty
            ' header.
            While RigheDati.MoveNext
                TestataPackingList = RiempiStrutturaTestataPackingList(RigheDati)
            End While

            Return TestataPackingList

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New FunzioniPackingList.TestataPackingList
        End Try
    End Function

    ''' <summary>
    ''' Standalone insert that owns its connection and transaction. It commits only when the
    ''' transactional overload returns a positive key; otherwise it rolls back and returns -1. The
    ''' parameter order differs from the transactional overload: here ChiaveAllestimento comes
    ''' first, while there it follows DataPackingList.
    ''' </summary>
    Public Function InserisciTestataPackingList(ByVal ChiaveAllestimento As Integer, _
                                                ByVal NumeroPackingList As String, _
                                                ByVal DataPackingList As Integer, _
                                                ByVal NumeroAllestimento As String, _
                                                ByVal DataAllestimento As Integer, _
                                                ByVal TipoDDT As TelnoVan.TelnoVan.TipoDDT, _
                                                ByVal ChiaveDDT As Integer, _
                                                ByVal NumeroDDT As String, _
                                                ByVal DataDDT As Integer, _
                                                ByVal Intestatario As String, _
                                                ByVal ClienteFatturazione As String, _
                                                ByVal IndirizzoAlternativo As String, _
                                                ByVal TotaleColli As Decimal, _
                                                ByVal TotalePesoNetto As Decimal, _
                                                ByVal TotalePesoLordo As Decimal, _
                                                ByVal TotalePallet As Decimal, _
                                                ByVal TotalePesoPallet As Decimal, _
                                                ByVal TotaleVolume As Decimal, _
                                                ByVal InserisciNoteElemento As Boolean, _
                                                ByVal AliasAS400 As String, _
                                                ByVal TotaleVolumeTeorico As Decimal) As Integer
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The header row, the optional notes and the document type check all run in this one
            ' transaction, so a failure in any of them undoes the header insert as well.
            DBDataTran = DBData.BeginTransaction

            Dim ChiaveInserimento As Integer = InserisciTestataPackingList(DBData, DBDataTran, NumeroPackingList, DataPackingList, ChiaveAllestimento, NumeroAllestimento, DataAllestimento, TipoDDT, ChiaveDDT, NumeroDDT, DataDDT, Intestatario, ClienteFatturazione, IndirizzoAlternativo, TotaleColli, TotalePesoNetto, TotalePesoLordo, TotalePallet, TotalePesoPallet, TotaleVolume, InserisciNoteElemento, AliasAS400, TotaleVolumeTeorico)
            ' The inner overload logs its own errors and returns -1; throwing here sends control
            ' to the Catch block, which rolls back.
            If ChiaveInserimento <= 0 Then Throw New Exception("er_InserisciTestataPackingList")

            DBDataTran.Commit()
            DBData.Close()

            Return ChiaveInserimento

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            ' DBDataTran is still Nothing if opening the connection failed, so there is nothing to
            ' roll back in that case.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Transactional insert for callers who manage the transaction themselves. It never commits or
    ''' rolls back, so when it returns -1 the caller must roll back, since the header row may
    ''' already have been written.
    ''' </summary>
    Public Function InserisciTestataPackingList(ByRef DBdata As OdbcConnection, _
                                                ByRef DBdataTran As OdbcTransaction, _
                                                ByVal NumeroPackingList As String, _
                                                ByVal DataPackingList As Integer, _
                                                ByVal ChiaveAllestimento As Integer, _
                                                ByVal NumeroAllestimento As String, _
                                                ByVal DataAllestimento As Integer, _
                                                ByVal TipoDDT As TelnoVan.TelnoVan.TipoDDT, _
                                                ByVal ChiaveDDT As Integer, _
                                                ByVal NumeroDDT As String, _
                                                ByVal DataDDT As Integer, _
                                                ByVal Intestatario As String, _
                                                ByVal ClienteFatturazione As String, _
                                                ByVal IndirizzoAlternativo As String, _
                                                Optional ByVal TotaleColli As Decimal = 0, _
                                                Optional ByVal TotalePesoNetto As Decimal = 0, _
                                                Optional ByVal TotalePesoLordo As Decimal = 0, _
                                                Optional ByVal TotalePallet As Decimal = 0, _
                                                Optional ByVal TotalePesoPallet As Decimal = 0, _
                                                Optional ByVal TotaleVolume As Decimal = 0, _
                                                Optional ByVal InserisciNoteElemento As Boolean = False, _
                                                Optional ByVal AliasAS400 As String = "", _
                                                Optional ByVal TotaleVolumeTeorico As Decimal = 0) As Integer
        Try
            ' The returned key is the CHIAVE of the new dt_pklist_head row; zero or less means the
            ' insert failed.
            Dim ChiaveInserimento As Integer = InserisciTestataPackingList_Dati(DBdata, DBdataTran, NumeroPackingList, DataPackingList, ChiaveAllestimento, NumeroAllestimento, DataAllestimento, TipoDDT, ChiaveDDT, NumeroDDT, DataDDT, Intestatario, ClienteFatturazione, IndirizzoAlternativo, TotaleColli, TotalePesoNetto, TotalePesoLordo, TotalePallet, TotalePesoPallet, TotaleVolume, AliasAS400, TotaleVolumeTeorico)
            If ChiaveInserimento <= 0 Then Throw New Exception("er_InserisciTestataPackingList")

            ' Notes are added only on request, using the new header key and Intestatario with two
            ' empty strings; a False result aborts the whole insert with -1.
            If InserisciNoteElemento Then
                If Not InserisciNoteTestataDaElemento(DBdata, DBdataTran, ChiaveInserimento, Intestatario, "", "") Then
                    Throw New Exception("er_InserisciNoteTestataDaElemento_" & Intestatario)
                End If
            End If

            ' Looks up the document type configured for the "PKLIST" causale. If none is found
            ' (Nothing or empty), the insert is treated as failed, so a missing configuration
            ' prevents packing lists from being created.
            Dim MyDocu As New FunzioniDocumentale(Login)
            Dim TipoDoc As String = MyDocu.RecuperaTipoDoc_DaCausale(DBdata, _
                                                                     DBdataTran, _
                                                                     "PKLIST", _
                                                                     FunzioniAnagrafiche.TipoCausale.Nessuno, _
                                                                     "", _
                                                                     "")
            If TipoDoc Is Nothing OrElse TipoDoc = "" Then
                Throw New Exception("Er_RecuperaTipoDoc_DaCausale_PKLIST")
            End If
            Dim tipoRif As String = "PACKINGLIST"

            Return ChiaveInserimento

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Builds and runs the INSERT, then reads back the new key. Fixed audit columns come from the
    ''' login, numbers are concatenated as literals, and free-text fields go through positional
    ''' parameters.
    ''' </summary>
    Private Function InserisciTestataPackingList_Dati(ByRef DBdata As OdbcConnection, _
                                                      ByRef DBdataTran As OdbcTransaction, _
                                                      ByVal NumeroPackingList As String, _
                                                      ByVal DataPackingList As Integer, _
                                                      ByVal ChiaveAllestimento As Integer, _
                                                      ByVal NumeroAllestimento As String, _
                                                      ByVal DataAllestimento As Integer, _
                                                      ByVal TipoDDT As TelnoVan.TelnoVan.TipoDDT, _
                                                      ByVal ChiaveDDT As Integer, _
                                                      ByVal NumeroDDT As String, _
                                                      ByVal DataDDT As Integer, _
                                                      ByVal Intestatario As String, _
                                                      ByVal ClienteFatturazione As String, _
                                                      ByVal IndirizzoAlternativo As String, _
                                                      ByVal TotaleColli As Decimal, _
                                                      ByVal TotalePesoNetto As Decimal, _
                                                      ByVal TotalePesoLordo As Decimal, _
                                                      ByVal TotalePallet As Decimal, _
                                                      ByVal TotalePesoPallet As Decimal, _
                                                      ByVal TotaleVolume As Decimal, _
                                                      ByVal AliasAS400 As String, _
                                                      ByVal TotaleVolumeTeorico As Decimal) As Integer
        Try
            ' Checked before any SQL runs, so an invalid license writes nothing and returns -1.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            Dim MySql As String = "INSERT INTO dt_pklist_head (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            MySql &= "CHIAVE,NUMERO,DATA,CHIAVEALLESTIMENTO,NUMEROALLESTIMENTO,DATAALLESTIMENTO,TIPODDT,CHIAVEDDT,NUMERODDT,DATADDT,"
            MySql &= "INTESTATARIO,CLIENTEFATTURAZIONE,INDIRIZZOALTERNATIVO,TOTALECOLLI,TOTALEPESONETTO,TOTALEPESOLORDO,TOTALEPALLET,TOTALEPESOPALLET,TOTALEVOLUME,TOTVOLTEORICO,STAMPATO,CONFERMATO,INVIATO,ALIAS)"
            ' Audit columns: INUSE 0, USERINUSE set to the session ID (which the key read-back
            ' below relies on), PRGINUSE and STATO empty, and PWDATA set to the database's current
            ' timestamp.
            MySql &= " VALUES(0,'" & Login.SessionID & "','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
            ' The key is computed inside the INSERT from the highest existing CHIAVE. For example,
            ' a highest key of 41 gives 42, and an empty table makes COALESCE fall back to 1. The
            ' alias lets the table be read in the subquery while it is also the insert target.
            MySql &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_pklist_head AS NEWK),"
            ' ODBC parameters are positional: each "?" takes the next value added to Parameters,
            ' regardless of the names used below. Adding, removing or reordering a "?" therefore
            ' requires the same change to the AddWithValue calls.
            MySql &= "?,"
            MySql &= DataPackingList & ","
            MySql &= ChiaveAllestimento & ","
            MySql &= "?,"
            MySql &= DataAllestimento & ","
            ' The enum is concatenated as its numeric value, the same form the lookups use in
            ' their WHERE clause.
            MySql &= TipoDDT & ","
            MySql &= ChiaveDDT & ","
            MySql &= "?,"
            MySql &= DataDDT & ","
            MySql &= "?,"
            MySql &= "?,"
            MySql &= "?,"
            ' Values are rounded to six decimals, then converted with the current culture. A comma
            ' decimal separator is replaced by a period so the SQL literal parses. For example,
            ' 12.3456789 becomes 12.345679, which may print as "12,345679" and is sent as
            ' 12.345679.
            MySql &= Math.Round(TotaleColli, 6).ToString.Replace(",", ".") & ","
            MySql &= Math.Round(TotalePesoNetto, 6).ToString.Replace(",", ".") & ","
            MySql &= Math.Round(TotalePesoLordo, 6).ToString.Replace(",", ".") & ","
            MySql &= Math.Round(TotalePallet, 6).ToString.Replace(",", ".") & ","
            MySql &= Math.Round(TotalePesoPallet, 6).ToString.Replace(",", ".") & ","
            MySql &= Math.Round(TotaleVolume, 6).ToString.Replace(",", ".") & ","
            MySql &= Math.Round(TotaleVolumeTeorico, 6).ToString.Replace(",", ".") & ","
            ' New headers start as not printed, not confirmed and not sent. These are the text and
            ' numeric forms that Boolean.Parse and CBool accept when the row is read back.
            MySql &= "'false','false',0,"
            ' The alias is not a parameter; it is escaped through Utility.ValidateString and
            ' placed in quotes, with Nothing treated as an empty string.
            MySql &= "'" & Utility.ValidateString(If(AliasAS400 Is Nothing, "", AliasAS400), TelnoVan.TelnoVan.MatchType.SQLString) & "')"
            Dim MyCommand As New OdbcCommand(MySql, DBdata, DBdataTran)
            ' Added in the same order as the six "?" placeholders: number, allestimento number,
            ' DDT number, intestatario, billing customer, alternate address. Nothing becomes an
            ' empty string in each case.
            MyCommand.Parameters.AddWithValue("@NUMERO", If(NumeroPackingList, ""))
            MyCommand.Parameters.AddWithValue("@NUMEROALLESTIMENTO", If(NumeroAllestimento, ""))
            MyCommand.Parameters.AddWithValue("@NUMERODDT", If(NumeroDDT, ""))
            MyCommand.Parameters.AddWithValue("@INTESTATARIO", If(Intestatario, ""))
            MyCommand.Parameters.AddWithValue("@CLIENTEFATTURAZIONE", If(ClienteFatturazione, ""))
            MyCommand.Parameters.AddWithValue("@INDIRIZZOALTERNATIVO", If(IndirizzoAlternativo, ""))
            Dim ValRitorno As Integer = MyCommand.ExecuteNonQuery
            ' Exactly one affected row is expected; any other count is treated as a failure and
            ' returns -1.
            If ValRitorno <> 1 Then Throw New Exception("er_InserisciTestataPackingList")

            ' Fallback key used if the read-back returns nothing.
            Dim ChiaveInserita As Integer = 1
            ' Reads the highest key among rows tagged with this session's ID. The query runs
            ' inside the same transaction, so it sees the row just inserted.
            MySql = "SELECT MAX(CHIAVE) FROM dt_pklist_head WHERE USERINUSE = '" & Login.SessionID & "'"
            MyCommand = New OdbcCommand(MySql, DBdata, DBdataTran)
            ' Appending "" turns a null scalar into an empty string, which keeps the fallback
            ' value of 1.
            Dim IDInserito As String = MyCommand.ExecuteScalar & ""
            If IDInserito <> "" Then ChiaveInserita = Integer.Parse(IDInserito)

            Return ChiaveInserita

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Records an attachment entry for a packing list through FunzioniDocumentale.SalvaFile_insert
    ''' inside the caller's transaction. It returns True only when a positive attachment ID comes
    ''' back and logs and returns False on any error.
    ''' </summary>
    Private Function InserisciTestataPackingList_ArchiviaDoc(ByRef DBdata As OdbcConnection, _
                                                             ByRef DBdataTran As OdbcTransaction, _
                                                             ByVal kTestata As Integer, _
                                                             ByVal tipoDoc As String, _
                                                             ByVal numeroDoc As String, _
                                                             ByVal dataDoc As String, _
                                                             ByVal tipoRiferimento As String, _
                                                             ByVal codeRiferimento As String, _
                                                             ByVal EleIntestatario As String) As Boolean
        Try

            ' Passed unchanged to SalvaFile_insert, together with the "pdf" attachment type.
            Dim ValidazioneAllegati As Integer = -1
            Dim TipoAllegato As String = "pdf"

            'Salvataggio PDF nella tabella allegati
            Dim TitoloAllegato As String = "Packing List n. " & numeroDoc & " date " & DateTime.ParseExact(dataDoc, "yyyyMMdd", New DateTimeFormatInfo()).ToString("dd/MM/yyyy")
            Dim MyDocu As New FunzioniDocumentale(Login)
            ' The same dataDoc string is also passed as an integer date, and DateTime.Now is sent
            ' alongside it. The header key, document type and number, reference type and code, and
            ' intestatario identify the attachment.
            Dim IDAllegato As Integer = MyDocu.SalvaFile_insert(DBdata, _
                                                                DBdataTran, _
                                                                "", _
                                                                kTestata, _
                                                                TitoloAllegato, _
                                                                tipoDoc, _
                                                                numeroDoc, _
                                                                tipoRiferimento, _
                                                                codeRiferimento, _
                                                                Login.Utente, _
                                                                ValidazioneAllegati, _
                                                                TipoAllegato, _
                                                                CType(dataDoc, Integer), _
                                                                FunzioniDocumentale.TipoPercorso.PWArchivio, _
                                                                0, _
                                                                EleIntestatario, _
                                                                DateTime.Now, _
                                                                0)
            ' A zero or negative ID means the attachment was not stored; throwing here makes the
            ' method return False.
            If IDAllegato <= 0 Then Throw New Exception("er_SalvaFile_insert")

            Return True

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function

End Class
