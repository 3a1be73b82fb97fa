Imports System.IO
Imports System.Web
Imports System.Data.Odbc
Imports System.Xml.XPath
Imports TelnoVan.PWExtension
Imports TelnoVan.TelnoVan
Partial Public Class FunzioniContabilita

#Region "Gestione tabella dt_speso_doc_rows"

    ''' <summary>
    ''' The enumerator must already sit on a DataRow, meaning MoveNext has returned True. Current is
    ''' indexed by column name through late binding.
    ''' </summary>
    Public Function RiempiStrutturaRigaSpesometro(ByVal RigheDati As System.Collections.IEnumerator) As RigaSpesometro
        Try

            ' Fields are copied by column name. A missing column or a value that cannot be
            ' converted raises; that is logged and Nothing is returned.
            RiempiStrutturaRigaSpesometro = New RigaSpesometro
            RiempiStrutturaRigaSpesometro.Chiave = RigheDati.Current("CHIAVE")
            RiempiStrutturaRigaSpesometro.KTestata = RigheDati.Current("KTESTATA")
            RiempiStrutturaRigaSpesometro.NumDoc = RigheDati.Current("NUMDOC")
            RiempiStrutturaRigaSpesometro.CodTipoDocTrasm = RigheDati.Current("TIPODOCTRASM")
            RiempiStrutturaRigaSpesometro.DataDoc = RigheDati.Current("DATADOC")
            RiempiStrutturaRigaSpesometro.DataReg = RigheDati.Current("DATAREG")
            RiempiStrutturaRigaSpesometro.Imponibile = RigheDati.Current("IMPONIBILE")
            RiempiStrutturaRigaSpesometro.Imposta = RigheDati.Current("IMPOSTA")
            RiempiStrutturaRigaSpesometro.CodIva = RigheDati.Current("CODIVA")
            RiempiStrutturaRigaSpesometro.Aliquota = RigheDati.Current("ALIQUOTA")
            RiempiStrutturaRigaSpesometro.PercIndetr = RigheDati.Current("PERCINDETR")
            RiempiStrutturaRigaSpesometro.Esigibilita = RigheDati.Current("ESIGIBILITA")
            RiempiStrutturaRigaSpesometro.CodNatura = RigheDati.Current("CODNATURA")
            RiempiStrutturaRigaSpesometro.CodRegIva = RigheDati.Current("CODREGIVA")
            RiempiStrutturaRigaSpesometro.TipoRegistro = RigheDati.Current("TIPOREGISTRO")
            RiempiStrutturaRigaSpesometro.PwInUser = RigheDati.Current("PWINUSER")
            RiempiStrutturaRigaSpesometro.PwInDate = RigheDati.Current("PWINDATE")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Data una chiave riga, recupera la riga nella tabella dt_speso_doc_rows.
    ''' </summary>
    ''' <param name="Chiave">Chiave della riga da leggere.</param>
    ''' <returns>Struttura RigaSpesometro, nulla se non trova nessuna chiave.</returns>
    Public Function RecuperaRigaSpesometro(ByVal Chiave As Integer) As RigaSpesometro

        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' This overload owns its connection. It opens the connection from the company
            ' connection string, passes no transaction, and closes it in Finally even after an
            ' error.
            RecuperaRigaSpesometro = RecuperaRigaSpesometro(DBData, Nothing, Chiave)

            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Data una chiave riga, recupera la riga nella tabella dt_speso_doc_rows.
    ''' </summary>
    ''' <param name="DBdata">Connessione DB.</param>
    ''' <param name="Chiave">Chiave della riga da leggere.</param>
    ''' <returns>Struttura RigaSpesometro, nulla se non trova nessuna chiave.</returns>
    Public Function RecuperaRigaSpesometro(ByRef DBdata As OdbcConnection, _
                                           ByVal Chiave As Integer) As RigaSpesometro

        Try

            ' The caller owns this connection and must have opened it. It is not closed here.
            RecuperaRigaSpesometro = RecuperaRigaSpesometro(DBData, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Data una chiave riga, recupera la riga nella tabella dt_speso_doc_rows.
    ''' </summary>
    ''' <param name="DBdata">Connessione DB.</param>
    ''' <param name="DBdataTran">Connessione transazione.</param>
    ''' <param name="Chiave">Chiave della riga da leggere.</param>
    ''' <returns>Struttura RigaSpesometro, nulla se non trova nessuna chiave.</returns>
    Public Function RecuperaRigaSpesometro(ByRef DBdata As OdbcConnection, _
                                           ByRef DBdataTran As OdbcTransaction, _
                                           ByVal Chiave As Integer) As RigaSpesometro

        Try

            Dim Record As New RigaSpesometro
            ' Record starts as Nothing, so a key with no row returns Nothing. If several rows
            ' share the key, the last one read wins.
            Record = Nothing

            Dim strSQL As String = "SELECT * FROM dt_speso_doc_rows WHERE CHIAVE=" & Chiave
            Dim dbCommand As New OdbcCommand(strSQL, DBData)
            ' When a transaction is passed, the command is rebuilt inside it. The read then
            ' belongs to the caller's transaction and sees its uncommitted rows.
            If Not DBDataTran Is Nothing Then dbCommand = New OdbcCommand(strSQL, DBData, DBDataTran)
            Dim dbAdapter As New OdbcDataAdapter(dbCommand)
            Dim myDataTable As New DataTable
            dbAdapter.Fill(myDataTable)
            Dim RigheDati As IEnumerator = myDataTable.Rows.GetEnumerator()
            While RigheDati.MoveNext()
                Record = RiempiStrutturaRigaSpesometro(RigheDati)
            End While

            Return Record

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Data una chiave del documento (tabella dt_speso_doc_hdrs), 
    ''' recupera le righe nella tabella dt_speso_doc_rows.
    ''' </summary>
    ''' <param name="KTestata">Chiave del documento PW.</param>
    ''' <returns>Collection di RigaSpesometro.</returns>
    Public Function RecuperaListaRigheSpesometroDaKTestata(ByVal KTestata As Integer) As System.Collections.ArrayList

        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Collezione As New ArrayList

            Collezione = RecuperaListaRigheSpesometroDaKTestata(DBData, Nothing, KTestata)

            DBData.Close()

            ' No matching rows give an empty list. Nothing is returned only when an error
            ' occurred.
            Return Collezione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Data una chiave del documento (tabella dt_speso_doc_hdrs), 
    ''' recupera le righe nella tabella dt_speso_doc_rows.
    ''' </summary>
    ''' <param name="DBdata">Connessione DB.</param>
    ''' <param name="KTestata">Chiave del documento PW.</param>
    ''' <returns>Collection di RigaSpesometro.</returns>
    Public Function RecuperaListaRigheSpesometroDaKTestata(ByRef DBdata As OdbcConnection, _
                                                           ByVal KTestata As Integer) As ArrayList

        Try

            ' The caller owns this connection and must have opened it. It is not closed here, and
            ' no transaction is used.
            RecuperaListaRigheSpesometroDaKTestata = RecuperaListaRigheSpesometroDaKTestata(DBData, Nothing, KTestata)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Data una chiave del documento (tabella dt_speso_doc_hdrs), 
    ''' recupera le righe nella tabella dt_speso_doc_rows.
    ''' </summary>
    ''' <param name="DBdata">Connessione DB.</param>
    ''' <param name="DBdataTran">Connessione transazione.</param>
    ''' <param name="KTestata">Chiave del documento PW.</param>
    ''' <returns>Collection di RigaSpesometro.</returns>
    Public Function RecuperaListaRigheSpesometroDaKTestata(ByRef DBdata As OdbcConnection, _
                                                           ByRef DBdataTran As OdbcTransaction, _
                                                           ByVal KTestata As Integer) As ArrayList

        Try

            Dim Collezione As New ArrayList

            Dim strSQL As String = "SELECT * FROM dt_speso_doc_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            strSQL &= " AND KTESTATA=" & KTestata
            ' Rows come back ordered by document number, then by document date.
            strSQL &= " ORDER BY NUMDOC,DATADOC"

            Dim dbCommand As New OdbcCommand(strSQL, DBData)
            If Not DBDataTran Is Nothing Then dbCommand = New OdbcCommand(strSQL, DBData, DBDataTran)
            ' This single "?" binds the company filter. Appending "" turns Nothing into an empty
            ' string. Rows whose DITTA is NULL or empty match any company, and only rows with an
            ' empty or NULL STATO are listed.
            dbCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim dbAdapter As New OdbcDataAdapter(dbCommand)
            Dim myDataTable As New DataTable
            dbAdapter.Fill(myDataTable)
            Dim RigheDati As IEnumerator = myDataTable.Rows.GetEnumerator()
            While RigheDati.MoveNext()
                ' The row mapper returns Nothing when it fails, so the list can hold Nothing items
                ' next to good ones.
                Collezione.Add(RiempiStrutturaRigaSpesometro(RigheDati))
            End While

            Return Collezione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Inserisce una riga nella tabella dt_speso_doc_rows.
    ''' </summary>
    ''' <param name="KTestata">Chiave del documento PW.</param>
    ''' <param name="NumDoc">Numero documento.</param>
    ''' <param name="CodTipoDocTrasm">Codice tipo documento trasmissione telematica.</param>
    ''' <param name="DataDoc">Data documento.</param>
    ''' <param name="DataReg">Data registrazione.</param>
    ''' <param name="Imponibile">Imponibile.</param>
    ''' <param name="Imposta">Imposta.</param>
    ''' <param name="CodIva">Codice IVA.</param>
    ''' <param name="Aliquota">Aliquota.</param>
    ''' <param name="PercIndetr">Percentuale indetraibile.</param>
    ''' <param name="Esigibilita">Flag esigibilità.</param>
    ''' <param name="CodRegIva">Codice registrazione IVA.</param>
    ''' <param name="TipoRegistro">Codice tipo registrazione IVA.</param>
    ''' <param name="CodNatura">Codice natura operazione.</param>
    ''' <returns>Ritorna -1 in caso di errore, la chiave in caso di inserimento riuscito.</returns>
    Public Function InserisciRigaSpesometro(ByVal KTestata As Integer, _
                                            ByVal NumDoc As String, _
                                            ByVal CodTipoDocTrasm As String, _
                                            ByVal DataDoc As Integer, _
                                            ByVal DataReg As Integer, _
                                            ByVal Imponibile As Decimal, _
                                            ByVal Imposta As Decimal, _
                                            ByVal CodIva As String, _
                                            ByVal Aliquota As Decimal, _
                                            ByVal PercIndetr As Integer, _
                                            ByVal Esigibilita As Boolean, _
                                            ByVal CodRegIva As String, _
                                            ByVal TipoRegistro As String, _
                                            ByVal CodNatura As String) As Integer

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The insert and the key read-back run in this one transaction. Commit happens only
            ' after a positive key comes back.
            DBDataTran = DBData.BeginTransaction()

            Dim ret As Integer = InserisciRigaSpesometro(DBData, DBDataTran, KTestata, NumDoc, CodTipoDocTrasm, DataDoc, DataReg, Imponibile, Imposta, CodIva, Aliquota, PercIndetr, Esigibilita, CodRegIva, TipoRegistro, CodNatura)

            ' A zero key counts as failure as well as -1. In both cases the whole insert is rolled
            ' back rather than committed.
            If ret <= 0 Then Throw New Exception("er_InserisciRigaSpesometro")

            DBDataTran.Commit()
            DBData.Close()

            Return ret

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            ' Rollback runs only if BeginTransaction succeeded. A failure while opening the
            ' connection just logs and returns -1.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Inserisce una riga nella tabella dt_speso_doc_rows.
    ''' </summary>
    ''' <param name="DBdata">Connessione DB.</param>
    ''' <param name="DBdataTran">Connessione transazione.</param>
    ''' <param name="KTestata">Chiave del documento PW.</param>
    ''' <param name="NumDoc">Numero documento.</param>
    ''' <param name="CodTipoDocTrasm">Codice tipo documento trasmissione telematica.</param>
    ''' <param name="DataDoc">Data documento.</param>
    ''' <param name="DataReg">Data registrazione.</param>
    ''' <param name="Imponibile">Imponibile.</param>
    ''' <param name="Imposta">Imposta.</param>
    ''' <param name="CodIva">Codice IVA.</param>
    ''' <param name="Aliquota">Aliquota.</param>
    ''' <param name="PercIndetr">Percentuale indetraibile.</param>
    ''' <param name="Esigibilita">Flag esigibilità.</param>
    ''' <param name="CodRegIva">Codice registrazione IVA.</param>
    ''' <param name="TipoRegistro">Codice tipo registrazione IVA.</param>
    ''' <param name="CodNatura">Codice natura operazione.</param>
    ''' <returns>Ritorna -1 in caso di errore, la chiave in caso di inserimento riuscito.</returns>
    Public Function InserisciRigaSpesometro(ByRef DBdata As OdbcConnection, _
                                            ByRef DBdataTran As OdbcTransaction, _
                                            ByVal KTestata As Integer, _
                                            ByVal NumDoc As String, _
                                            ByVal CodTipoDocTrasm As String, _
                                            ByVal DataDoc As Integer, _
                                            ByVal DataReg As Integer, _
                                            ByVal Imponibile As Decimal, _
                                            ByVal Imposta As Decimal, _
                                            ByVal CodIva As String, _
                                            ByVal Aliquota As Decimal, _
                                            ByVal PercIndetr As Integer, _
                                            ByVal Esigibilita As Boolean, _
                                            ByVal CodRegIva As String, _
                                            ByVal TipoRegistro As String, _
                                            ByVal CodNatura As String) As Integer

        Try

            ' The license check comes before any SQL, so an invalid license returns -1 without
            ' touching the table.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            Dim dbStringa As String = ""
            Dim dbCommand As OdbcCommand = Nothing

            dbStringa = "INSERT INTO  dt_speso_doc_rows (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,KTESTATA,NUMDOC,TIPODOCTRASM,DATADOC,DATAREG,IMPONIBILE,IMPOSTA,CODIVA,ALIQUOTA,PERCINDETR,ESIGIBILITA,CODREGIVA,TIPOREGISTRO,CODNATURA,PWINUSER,PWINDATE)"
            ' The three "?" markers are positional ODBC parameters. They bind in the order added
            ' below: USERINUSE, PWUTENTE, then PWPROGRAMMA. The names passed to AddWithValue are
            ' not used for matching, so the order must follow the column list.
            dbStringa &= " VALUES(0,?,'',"
            dbStringa &= "CURRENT_TIMESTAMP,?,?,"
            dbStringa &= "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.Numeric) & "','',"
            ' The new key is computed inside the INSERT as one more than the highest CHIAVE in the
            ' whole table, or 1 when the table is empty. For example, a current maximum of 41
            ' gives 42. The key is not limited to this company or document.
            dbStringa &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_speso_doc_rows AS NEWK),"
            dbStringa &= KTestata & ","
            dbStringa &= "'" & Utility.ValidateString(NumDoc, TelnoVan.TelnoVan.MatchType.Numeric) & "',"
            dbStringa &= "'" & Utility.ValidateString(CodTipoDocTrasm, TelnoVan.TelnoVan.MatchType.Numeric) & "',"
            dbStringa &= DataDoc & ","
            dbStringa &= DataReg & ","
            ' The value is rounded to two decimals, then any comma is turned into a dot, because
            ' ToString follows the current culture. For example, 1234.567 becomes 1234.57, which
            ' an Italian culture prints as "1234,57" and which is written as "1234.57". Decimal
            ' Math.Round sends midpoints to the even digit.
            dbStringa &= Math.Round(Imponibile, 2).ToString().Replace(",", ".") & ","
            dbStringa &= Math.Round(Imposta, 2).ToString().Replace(",", ".") & ","
            dbStringa &= "'" & Utility.ValidateString(CodIva, TelnoVan.TelnoVan.MatchType.Numeric) & "',"
            ' The rate keeps four decimals, with the same comma-to-dot step as the amounts.
            dbStringa &= Math.Round(Aliquota, 4).ToString().Replace(",", ".") & ","
            dbStringa &= PercIndetr & ","
            ' The boolean flag is stored as the integer that Convert_BooleanToInt returns.
            dbStringa &= Utility.Convert_BooleanToInt(Esigibilita) & ","
            dbStringa &= "'" & Utility.ValidateString(CodRegIva, TelnoVan.TelnoVan.MatchType.Numeric) & "',"
            dbStringa &= "'" & Utility.ValidateString(TipoRegistro, TelnoVan.TelnoVan.MatchType.Numeric) & "',"
            dbStringa &= "'" & Utility.ValidateString(CodNatura, TelnoVan.TelnoVan.MatchType.Numeric) & "',"
            dbStringa &= "'" & Utility.ValidateString(Login.Utente, TelnoVan.TelnoVan.MatchType.Numeric) & "',"
            ' PWINDATE holds the client's local date as eight digits, year, month and day. PWDATA
            ' instead takes the database server's CURRENT_TIMESTAMP.
            dbStringa &= Date.Now.ToString("yyyyMMdd") & ")"
            dbCommand = New OdbcCommand(dbStringa, DBData, DBDataTran)
            dbCommand.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
            dbCommand.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            dbCommand.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Anything other than exactly one inserted row raises, and the method returns -1.
            If dbCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciRIgaSpesometro")

            Dim Chiave As Integer = 0

            ' The key is read back as the highest CHIAVE whose USERINUSE equals this session id.
            ' The read runs on the same connection and transaction, so the row just inserted is
            ' visible before commit. If nothing matches, Chiave stays 0, and the wrapper treats 0
            ' as failure.
            dbStringa = "SELECT MAX(CHIAVE) FROM dt_speso_doc_rows WHERE USERINUSE=?"
            dbCommand = New OdbcCommand(dbStringa, DBData, DBDataTran)
            dbCommand.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
            Dim ChiaveString As String = dbCommand.ExecuteScalar() & ""
            If ChiaveString <> "" Then Chiave = Integer.Parse(ChiaveString)

            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Data una chiave riga elimina la riga dalla tabella dt_speso_doc_rows.
    ''' </summary>
    ''' <param name="Chiave">Chiave della riga da eliminare.</param>
    ''' <returns>Restituisce True se l'eliminazione è andata a buon fine, False altrimenti.</returns>
    Public Function EliminaRigaSpesometro(ByVal Chiave As Integer) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            ' A False result from the inner delete is turned into an exception carrying the key,
            ' which leads to rollback and False.
            If Not EliminaRigaSpesometro(DBData, DBDataTran, Chiave) Then Throw New Exception("er_EliminaRigaSpesometro_" & Chiave)

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Data una chiave riga elimina la riga dalla tabella dt_speso_doc_rows.
    ''' </summary>
    ''' <param name="DBdata">Connessione al DB.</param>
    ''' <param name="DBdataTran">Connessione transazione.</param>
    ''' <param name="Chiave">Chiave della riga da eliminare.</param>
    ''' <returns>Restituisce True se l'eliminazione è andata a buon fine, False altrimenti.</returns>
    Public Function EliminaRigaSpesometro(ByRef DBdata As OdbcConnection, _
                                          ByRef DBdataTran As OdbcTransaction, _
                                          ByVal Chiave As Integer) As Boolean

        Try

            Dim Clausole As New Specialized.StringCollection
            ' The delete is filtered by key alone, with no company condition.
            Clausole.Add("CHIAVE=" & Chiave)

            Dim ret As Integer = Utility.DeleteRecord(DBData, _
                                                      DBDataTran, _
                                                      "dt_speso_doc_rows", _
                                                      Clausole, _
                                                      True)
            ' Only a negative result from DeleteRecord counts as failure. A result of zero still
            ' returns True.
            If ret < 0 Then Throw New Exception("er_DeleteRecord")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try

    End Function

#End Region

End Class
