' Manages INTRA extraction records in the dt_intra table for the current company. It checks
' whether a confirmed extraction already covers a validity value, inserts a new unconfirmed
' extraction, deletes unconfirmed extractions together with their headers and rows, toggles the
' confirmed flag, and reads header records. Most operations come in pairs: one overload opens its
' own connection from Login.DBAziendaString, begins a transaction and delegates, while the other
' uses the caller's open connection and transaction so several steps can share one unit of work.
' Errors are logged through Utility.LogRecord and returned as False, -1 or Nothing instead of
' being thrown.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan


Partial Public Class FunzioniContabilita

    ''' <summary>
    ''' Opens a private connection and transaction, then delegates to the four-argument overload.
    ''' The query only reads, so no commit is issued: the transaction is rolled back on an exception
    ''' and the connection is closed in Finally either way.
    ''' </summary>
    Public Function ControllaGenerazioneDatiIntra(ByVal TipoEstrazione As TipoEstrazioneIntra, ByVal ValiditaDa As Integer) As Boolean

        Dim Ris As Boolean
        Dim objDBConnection As New System.Data.Odbc.OdbcConnection
        Dim objDBTran As OdbcTransaction = Nothing

        Try
            objDBConnection.ConnectionString = Login.DBAziendaString
            objDBConnection.Open()

            objDBTran = objDBConnection.BeginTransaction

            Ris = ControllaGenerazioneDatiIntra(objDBConnection, objDBTran, TipoEstrazione, ValiditaDa)

            Return Ris

        Catch Err As Exception

            ' The read overloads log under Login.Utente, while the insert and delete paths below
            ' log under the fixed label "PWNET".
            Utility.LogRecord(Err, Login.Utente)

            ' objDBTran is still Nothing if Open or BeginTransaction threw, so the check avoids a
            ' second exception inside the handler.
            If Not objDBTran Is Nothing Then
                objDBTran.Rollback()
            End If

            Return False

        Finally
            If Not objDBConnection.State = ConnectionState.Closed Then objDBConnection.Close()

        End Try

    End Function

    ''' <summary>
    ''' Passes Nothing as the transaction, so the count runs on the caller's connection outside any
    ''' transaction. The connection must already be open.
    ''' </summary>
    Public Function ControllaGenerazioneDatiIntra(ByRef DBData As OdbcConnection, ByVal TipoEstrazione As TipoEstrazioneIntra, ByVal ValiditaDa As Integer) As Boolean

        Dim Ris As Boolean

        Try
            Ris = ControllaGenerazioneDatiIntra(DBData, Nothing, TipoEstrazione, ValiditaDa)
            Return Ris

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Returns True when no confirmed extraction of this type covers ValiditaDa, meaning generation
    ''' may proceed. It returns False when one exists and also when the query fails, so callers
    ''' cannot tell a blocked period from a database error.
    ''' </summary>
    Public Function ControllaGenerazioneDatiIntra(ByRef DBData As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TipoEstrazione As TipoEstrazioneIntra, ByVal ValiditaDa As Integer) As Boolean
        Try
            ' CONTROLLO LA SELEZIONI DI PERIODO E VALIDITA'
            Dim DBCount As OdbcCommand = Nothing
            Dim strSql As String = "SELECT COUNT(*) FROM dt_intra"
            ' Company filter shared with the delete query: rows with no company, or with the
            ' current one, and with an empty or null STATO.
            strSql += " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') "
            strSql += " AND REGCONFERMATA=" & Utility.Convert_BooleanToInt(True)
            strSql += " And TIPOESTRAZIONE = " & CInt(TipoEstrazione)
            ' The range test is inclusive and the integers are concatenated straight into the SQL.
            ' For example, a row with VALIDITADA 100 and VALIDITAA 200 matches ValiditaDa 100, 150
            ' or 200, but not 201.
            strSql += " AND VALIDITADA<=" & ValiditaDa & " AND VALIDITAA>=" & ValiditaDa

            If Not DBdataTran Is Nothing Then
                DBCount = New Odbc.OdbcCommand(strSql, DBData, DBdataTran)
            Else
                DBCount = New Odbc.OdbcCommand(strSql, DBData)
            End If
            ' ODBC binds ? placeholders by position, not by name, so the single parameter fills
            ' the DITTA placeholder. Appending "" turns a Nothing company into an empty string.
            DBCount.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' ExecuteScalar returns an Object, so the comparison with 0 is late-bound. Any count
            ' above zero means a confirmed extraction already exists for that validity.
            If DBCount.ExecuteScalar() > 0 Then
                Return False
            Else
                Return True
            End If

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)

            Return False

        End Try
    End Function


    ''' <summary>
    ''' Commits only when the inner insert returns a positive key. Both -1 (error) and 0 (key not
    ''' found after insert) roll back the new row, and -1 is returned.
    ''' </summary>
    Public Function InserisciEstrazioneIntra(ByVal TipoEstrazioneIntra As FunzioniContabilita.TipoEstrazioneIntra, ByVal Periodo As FunzioniContabilita.Periodo, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, ByVal CessBeniSMarino As Boolean) As Integer
        Dim objDBConnection As New System.Data.Odbc.OdbcConnection
        Dim objDBTran As OdbcTransaction = Nothing

        Try
            objDBConnection.ConnectionString = Login.DBAziendaString
            objDBConnection.Open()

            objDBTran = objDBConnection.BeginTransaction
            Dim Chiave As Integer = InserisciEstrazioneIntra(objDBConnection, objDBTran, TipoEstrazioneIntra, Periodo, ValiditaDa, ValiditaA, CessBeniSMarino)
            If Chiave <= 0 Then Throw New Exception("er_InserisciEstrazioneIntra")

            objDBTran.Commit()
            objDBConnection.Close()

            Return Chiave

        Catch Err As Exception
            Utility.LogRecord(Err, "PWNET")

            If Not objDBTran Is Nothing Then
                objDBTran.Rollback()
            End If

            Return -1

        Finally
            If Not objDBConnection.State = ConnectionState.Closed Then objDBConnection.Close()

        End Try
    End Function

    ''' <summary>
    ''' Inserts one unconfirmed extraction row (REGCONFERMATA false) for the current company, then
    ''' reads its key back. A check on Login.validLicense runs first, and a failed check ends in -1
    ''' like any other error.
    ''' </summary>
    Public Function InserisciEstrazioneIntra(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TipoEstrazioneIntra As FunzioniContabilita.TipoEstrazioneIntra, ByVal Periodo As FunzioniContabilita.Periodo, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, ByVal CessBeniSMarino As Boolean) As Integer

        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            Dim strSql As String = ""
            Dim DBCommand As OdbcCommand = Nothing
            ' The column list and the VALUES list must stay aligned one to one. The five ?
            ' placeholders are bound in order: USERINUSE, PWUTENTE, PWPROGRAMMA, DITTA, PWINUSER.
            strSql = "INSERT INTO dt_intra (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,TIPOESTRAZIONE,PERIODO,VALIDITADA,VALIDITAA,REGCONFERMATA,NUMERORIFERIMENTO,CESSBENISMARINO,PWINUSER,PWINDATE)"
            ' USERINUSE is set to the session ID so that the key can be found again by the SELECT
            ' that follows the insert.
            strSql += " VALUES(0,?,'',"                                          'INUSE, USERINUSE, PRGINUSE
            strSql += "CURRENT_TIMESTAMP,?,?,"                                   'PWDATA, PWUTENTE, PWPROGRAMMA
            strSql += "?,'',"                                                    'DITTA, STATO
            ' The key is computed inside the INSERT as the highest existing key plus one, or 1 for
            ' an empty table. For example, an existing maximum of 41 gives 42. The alias lets the
            ' subquery read the same table being inserted into.
            strSql += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_intra AS NEWK)," 'CHIAVE
            ' The extraction type, period and validity bounds are written straight into the SQL
            ' text as numbers, not bound as parameters.
            strSql += TipoEstrazioneIntra & ","                                  'TIPOESTRAZIONE
            strSql += Periodo & ","                                              'PERIODO
            strSql += ValiditaDa & "," & ValiditaA & ","                         'VALIDITADA, VALIDITAA
            strSql += Utility.Convert_BooleanToInt(False) & ","                  'REGCONFERMATA,
            strSql += "'',"                                                       'NUMERORIFERIMENTO
            strSql += Utility.Convert_BooleanToInt(CessBeniSMarino) & ","         'CESSBENISMARINO
            strSql += "?,"                                                        'PWINUSER
            ' PWINDATE is the client's current date formatted as an eight-digit yyyyMMdd number,
            ' while PWDATA takes the database server's CURRENT_TIMESTAMP.
            strSql += Date.Now.ToString("yyyyMMdd") & ")" 'PWINDATE

            DBCommand = New Odbc.OdbcCommand(strSql, DBdata, DBdataTran)
            DBCommand.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            DBCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' DITTA and PWINUSER pass through Utility.ValidateString before binding, whereas
            ' PWUTENTE is bound as given.
            DBCommand.Parameters.AddWithValue("@DITTA", Utility.ValidateString(Login.Azienda, Utility.MatchType.MIXED_Match) & "")
            DBCommand.Parameters.AddWithValue("@PWINUSER", Utility.ValidateString(Login.Utente, Utility.MatchType.MIXED_Match) & "")
            ' Exactly one affected row is required; any other count is treated as a failed insert.
            If DBCommand.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciEstrazioneIntra")

            Dim Chiave As Integer = 0
            ' Each new key is one above the table maximum, so the highest key carrying this
            ' session ID is the row just inserted, even if the session inserted earlier rows. The
            ' query runs in the same transaction, so it sees the uncommitted row.
            strSql = "SELECT MAX(CHIAVE) FROM dt_intra WHERE USERINUSE=?"
            DBCommand = New Odbc.OdbcCommand(strSql, DBdata, DBdataTran)
            DBCommand.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")

            ' A null result concatenated with "" becomes an empty string, which leaves Chiave at
            ' 0. The outer overload treats 0 as a failure.
            Dim KeyRecord As String = DBCommand.ExecuteScalar() & ""
            If Not KeyRecord = "" Then Chiave = Integer.Parse(KeyRecord)

            Return Chiave

        Catch Err As Exception
            Utility.LogRecord(Err, "PWNET")
            Return -1

        End Try

    End Function

    ''' <summary>
    ''' Wraps the whole batch in one transaction: if any single extraction fails to delete, every
    ''' deletion made so far is rolled back.
    ''' </summary>
    Public Function EliminaEstrazioneIntraDaTipoEstrValidita(ByVal TipoEstrazione As TipoEstrazioneIntra, ByVal ValiditaDa As Integer, Optional ByVal EliminaRettificheManuali As Boolean = False) As Boolean

        Dim objDBConnection As New System.Data.Odbc.OdbcConnection
        Dim objDBTran As OdbcTransaction = Nothing

        Try
            objDBConnection.ConnectionString = Login.DBAziendaString
            objDBConnection.Open()

            objDBTran = objDBConnection.BeginTransaction

            If Not EliminaEstrazioneIntraDaTipoEstrValidita(objDBConnection, objDBTran, TipoEstrazione, ValiditaDa, EliminaRettificheManuali) Then Throw New Exception("er_EliminaEstrazioneIntraDaValidita_" & ValiditaDa)

            objDBTran.Commit()
            objDBConnection.Close()

            Return True

        Catch Err As Exception
            Utility.LogRecord(Err, "PWNET")

            If Not objDBTran Is Nothing Then
                objDBTran.Rollback()
            End If

            Return False

        Finally
            If Not objDBConnection.State = ConnectionState.Closed Then objDBConnection.Close()

        End Try

    End Function

    ''' <summary>
    ''' Elimina l'estrazione INTRA, le RIGHE e le TESTATE ad essa legate
    ''' le rettifiche manuali vengono eliminate solo se previsto.
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="TipoEstrazione"></param>
    ''' <param name="ValiditaDa"></param>
    ''' <param name="EliminaRettificheManuali"></param>
    ''' <returns></returns>
    Public Function EliminaEstrazioneIntraDaTipoEstrValidita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TipoEstrazione As TipoEstrazioneIntra, ByVal ValiditaDa As Integer, Optional ByVal EliminaRettificheManuali As Boolean = False) As Boolean

        ' Collects the unconfirmed extractions of this type that cover ValiditaDa and deletes each
        ' one through EliminaEstrazioneIntra on the same connection and transaction. The first
        ' failure stops the loop and returns False; undoing the earlier deletions is left to the
        ' caller's rollback.
        Try
            Dim DBCommand As OdbcCommand = Nothing

            Dim ListaEstrazioni As ArrayList = Nothing
            Dim ListaKEstrazione As ArrayList = Nothing
            Dim strSql As String = "SELECT CHIAVE FROM dt_intra"
            strSql += " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') "
            ' Only unconfirmed extractions are selected, which is the opposite of the check
            ' method. Confirmed extractions are never deleted by this path.
            strSql += " AND REGCONFERMATA=" & Utility.Convert_BooleanToInt(False)
            strSql += " And TIPOESTRAZIONE = " & CInt(TipoEstrazione)
            strSql += " AND VALIDITADA<=" & ValiditaDa & " AND VALIDITAA>=" & ValiditaDa

            If Not DBdataTran Is Nothing Then
                DBCommand = New Odbc.OdbcCommand(strSql, DBdata, DBdataTran)
            Else
                DBCommand = New Odbc.OdbcCommand(strSql, DBdata)
            End If
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            ' All keys are loaded into a DataTable first, so no data reader is still open on the
            ' connection while the delete commands run.
            Dim oda As New OdbcDataAdapter(DBCommand)
            Dim dt As New DataTable
            oda.Fill(dt)

            ' CICLO LA LISTA DELLE ESTRAZIONI
            For Each riga As DataRow In dt.Rows
                ' riga("CHIAVE") is an Object converted implicitly to the Integer key parameter.
                If EliminaEstrazioneIntra(DBdata, DBdataTran, riga("CHIAVE"), EliminaRettificheManuali) = False Then
                    Throw New Exception("er_EliminaEstrazioneIntra_" & riga("CHIAVE"))
                End If

            Next

            Return True

        Catch Err As Exception
            Utility.LogRecord(Err, "PWNET")

            Return False

        Finally
        End Try
    End Function

    ''' <summary>
    ''' Elimina l'estrazione INTRA, le RIGHE e le TESTATE ad essa legate
    ''' le rettifiche manuali vengono eliminate solo se previsto.
    ''' </summary>
    ''' <param name="KEstrazione"></param>
    ''' <param name="EliminaRettificheManuali"></param>
    ''' <returns></returns>
    Public Function EliminaEstrazioneIntra(ByVal KEstrazione As Integer, Optional ByVal EliminaRettificheManuali As Boolean = False) As Boolean

        ' Own-connection wrapper: it commits only if every header, row and extraction deletion
        ' succeeds, and otherwise rolls everything back and returns False.
        Dim objDBConnection As New System.Data.Odbc.OdbcConnection
        Dim objDBTran As OdbcTransaction = Nothing

        Try
            objDBConnection.ConnectionString = Login.DBAziendaString
            objDBConnection.Open()

            objDBTran = objDBConnection.BeginTransaction

            If Not EliminaEstrazioneIntra(objDBConnection, objDBTran, KEstrazione, EliminaRettificheManuali) Then Throw New Exception("er_EliminaEstrazioneIntra_" & KEstrazione)

            objDBTran.Commit()
            objDBConnection.Close()

            Return True

        Catch Err As Exception
            Utility.LogRecord(Err, "PWNET")

            If Not objDBTran Is Nothing Then
                objDBTran.Rollback()
            End If

            Return False

        Finally
            If Not objDBConnection.State = ConnectionState.Closed Then objDBConnection.Close()

        End Try

    End Function

    ''' <summary>
    ''' Elimina l'estrazione INTRA, le RIGHE e le TESTATE ad essa legate
    ''' le rettifiche manuali vengono eliminate solo se previsto.
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="KEstrazione"></param>
    ''' <param name="EliminaRettificheManuali"></param>
    ''' <returns></returns>
    Public Function EliminaEstrazioneIntra(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KEstrazione As Integer, Optional ByVal EliminaRettificheManuali As Boolean = False) As Boolean

        Try

            ' Each header of the extraction is judged separately. With EliminaRettificheManuali
            ' every header is deleted. Without it, ordinary headers and adjustment headers created
            ' by the current user are deleted, while adjustment headers created by another user
            ' are kept and set RettificaManualeTrovata.
            Dim ListaTestate As ArrayList = RecuperaListaTestataIntraDaKEstrazione(DBdata, DBdataTran, KEstrazione)
            Dim ListaRighe As ArrayList = Nothing
            Dim DaEliminare As Boolean = False
            Dim RettificaManualeTrovata As Boolean = False
            Dim EliminaTestata As Boolean = False


            ' With no headers, the loop is skipped and RettificaManualeTrovata stays False, so the
            ' extraction row itself is still deleted below.
            If Not ListaTestate Is Nothing AndAlso ListaTestate.Count > 0 Then

                ' CICLO LA LISTA DELLE TESTATE
                For Each R As TestataRecordIntra In ListaTestate

                    'Controllo se devo eliminare la testata/riga
                    EliminaTestata = False
                    If EliminaRettificheManuali Then
                        'Le elimino a prescindere
                        'Elimino
                        EliminaTestata = True
                    Else
                        'Elimino solo se non 
                        If R.Rettifica Then
                            ' Example: a header with Rettifica True, PwInUser "A" and current user
                            ' "B" is kept. Because of that, the extraction row is not deleted
                            ' either.
                            If R.PwInUser = Login.Utente Then
                                'Elimino
                                EliminaTestata = True
                            Else
                                EliminaTestata = False
                                RettificaManualeTrovata = True
                            End If
                        Else
                            'Elimino
                            EliminaTestata = True
                        End If
                    End If


                    'Se devo eliminare...
                    If EliminaTestata Then

                        ' CICLO LE RIGHE DELLA TESTATA E LE ELIMINO
                        ListaRighe = RecuperaListaRigheIntraDaKTestata(DBdata, DBdataTran, R.Chiave, -1)
                        ' The header's rows are deleted before the header itself. Any failed row
                        ' deletion aborts the whole method with False.
                        If Not ListaRighe Is Nothing AndAlso ListaRighe.Count > 0 Then
                            For Each Riga As RigaRecordIntra In ListaRighe
                                If EliminaRigaRecordIntra(DBdata, DBdataTran, Riga.Chiave) = False Then Throw New Exception("er_EliminaRigaRecordIntra_" & Riga.Chiave)
                            Next
                        End If

                        ' ELIMINO LA TESTATA SPECIFICATA
                        If EliminaTestataRecordIntra(DBdata, DBdataTran, R.Chiave) = False Then Throw New Exception("er_EliminaTestataRecordIntra_" & R.Chiave)
                    End If

                Next

            End If

            'Gestione Eliminazione ESTRAZIONE
            If RettificaManualeTrovata Then
                If EliminaRettificheManuali Then
                    'Elimino
                    'Cancello l'estrazione
                    Dim Filtro As New Specialized.StringCollection
                    Filtro.Add("CHIAVE=" & KEstrazione)
                    If Utility.DeleteRecord(DBdata, DBdataTran, "dt_intra", Filtro, True) < 0 Then Throw New Exception("er_DeleteRecord")
                Else
                    'Non faccio nulla
                End If
            Else
                'Nessuna rettifica Manuale
                'Cancello l'estrazione
                Dim Filtro As New Specialized.StringCollection
                Filtro.Add("CHIAVE=" & KEstrazione)
                ' The extraction row is deleted only when no other user's adjustment header was
                ' kept, so surviving headers still point to an existing extraction. Only a
                ' negative result from DeleteRecord counts as a failure; zero deleted rows is
                ' accepted.
                If Utility.DeleteRecord(DBdata, DBdataTran, "dt_intra", Filtro, True) < 0 Then Throw New Exception("er_DeleteRecord")
            End If


            Return True

        Catch Err As Exception
            Utility.LogRecord(Err, "PWNET")

            Return False

        Finally
        End Try
    End Function

    ''' <summary>
    ''' Own-connection wrapper that commits the flag change, or rolls it back and returns False.
    ''' </summary>
    Public Function ModificaStatoInviatoIntra(ByVal Chiave As Integer, ByVal Inviato As Boolean) As Boolean

        Dim objDBConnection As New System.Data.Odbc.OdbcConnection
        Dim objDBTran As OdbcTransaction = Nothing

        Try
            objDBConnection.ConnectionString = Login.DBAziendaString
            objDBConnection.Open()

            objDBTran = objDBConnection.BeginTransaction

            If Not ModificaStatoInviatoIntra(objDBConnection, objDBTran, Chiave, Inviato) Then Throw New Exception("er_ModificaStatoInviatoIntra_" & Chiave)

            objDBTran.Commit()
            objDBConnection.Close()

            Return True

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)

            If Not objDBTran Is Nothing Then
                objDBTran.Rollback()
            End If

            Return False

        Finally
            If Not objDBConnection.State = ConnectionState.Closed Then objDBConnection.Close()

        End Try

    End Function

    ''' <summary>
    ''' Writes Inviato into REGCONFERMATA for the given key. Setting it True makes the extraction
    ''' count in ControllaGenerazioneDatiIntra and removes it from the deletions done by
    ''' EliminaEstrazioneIntraDaTipoEstrValidita.
    ''' </summary>
    Public Function ModificaStatoInviatoIntra(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Inviato As Boolean) As Boolean

        Try
            Dim Filtro As New Specialized.StringCollection
            Filtro.Add("CHIAVE=" & Chiave)
            ' SetFlag must report exactly one affected row, so a key that does not exist fails
            ' instead of passing silently.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_intra", Inviato, "REGCONFERMATA", Filtro) <> 1 Then Throw New Exception("er_ModificaStatoInviatoIntra_" & Chiave)

            Return True

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)

            Return False

        Finally
        End Try
    End Function

    ''' <summary>
    ''' Copies the enumerator's current row into a new TestataRecordIntra through late-bound Item
    ''' lookups. The caller must already have advanced the enumerator so that Current is valid. A
    ''' missing column or a value that cannot be converted to its field raises an error, which is
    ''' logged, and Nothing is returned.
    ''' </summary>
    Public Function RiempiStrutturaTestataRecordIntra(ByVal RigheDati As IEnumerator) As TestataRecordIntra
        Try
            '  setto i dati del recordset nella struttura dati Intra
            Dim NewStruttura As New TestataRecordIntra
            With NewStruttura
                .Chiave = RigheDati.Current.Item("CHIAVE")
                .KEstrazione = RigheDati.Current.Item("KESTRAZIONE")
                .KRegConta = RigheDati.Current.Item("KREGCONTA")
                ' Several column names differ from the field names they fill, for example NUMDOC
                ' goes to NumFattura and NUMPRIVA goes to NumProtocollo.
                .NumRegConta = RigheDati.Current.Item("NUMREGCONTA")
                .CodCausCont = RigheDati.Current.Item("CODCAUSCONT")
                .CodRegIva = RigheDati.Current.Item("CODREGIVA")
                .KFatt = RigheDati.Current.Item("KFATT")
                .NumFattura = RigheDati.Current.Item("NUMDOC")
                .NumProtocollo = RigheDati.Current.Item("NUMPRIVA")
                .DataDoc = RigheDati.Current.Item("DATADOC")
                .DataCompetenza = RigheDati.Current.Item("DATACOMPETENZA")
                .CodElemento = RigheDati.Current.Item("ELEMENTO")
                .RagioneSocialeEle = RigheDati.Current.Item("RAGIONESOCIALE")
                .CodIsoNazioneEle = RigheDati.Current.Item("CODISONAZELE")
                .PartitaIva = RigheDati.Current.Item("PARTITAIVA")
                .ValutaStatoForn = RigheDati.Current.Item("VALUTASTATOFORN")
                .ValutaDoc = RigheDati.Current.Item("VALUTADOC")
                .CambioDoc = RigheDati.Current.Item("CAMBIODOC")
                .CodNaturaTransazione = RigheDati.Current.Item("NATURATRANSAZIONE")
                .CodCondConsegna = RigheDati.Current.Item("CONDIZIONECONSEGNA")
                .CodModoTrasporto = RigheDati.Current.Item("MODOTRASPORTO")
                .CosIsoEleOrigine = RigheDati.Current.Item("CODISOELEORIGINE")
                .ProvinciaOrigine = RigheDati.Current.Item("PROVINCIAORIGINE")
                .CodCausVenAcq = RigheDati.Current.Item("CODCAUSACQVEN")
                .ImportoTotale = RigheDati.Current.Item("VATOT")
                .ImportoTotaleVa = RigheDati.Current.Item("VATOTVA")
                .CodiceServizio = RigheDati.Current.Item("CODSERVIZIO")
                .ModErogazione = RigheDati.Current.Item("MODEROGAZ")
                .ModIncasso = RigheDati.Current.Item("MODINCASSO")

                'Rettfiche
                .Rettifica = RigheDati.Current.Item("RETTIFICA")
                ' These adjustment reference fields are copied as stored; nothing here checks that
                ' they are consistent with the Rettifica flag.
                .AnnoRifRett = RigheDati.Current.Item("ANNORIFRETT")
                .MeseRiffRett = RigheDati.Current.Item("MESERIFRETT")
                .ProtocolloRett = RigheDati.Current.Item("PROTOCOLLORETT")
                .CodSezDoganaRett = RigheDati.Current.Item("CODSEZDOGANARETT")

                ' PwInUser is the value EliminaEstrazioneIntra compares with Login.Utente to
                ' decide whether an adjustment header may be deleted.
                .PwInUser = RigheDati.Current.Item("PWINUSER")
                .PwInDate = RigheDati.Current.Item("PWINDATE")
            End With

            ' RITORNO LA SCHEDA COMPILATA E VALIDA
            Return NewStruttura

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Read-only lookup: it opens a connection without a transaction and passes Nothing to the
    ''' connection-based overload. Any error is logged and Nothing is returned, and Finally closes
    ''' the connection if it is still open.
    ''' </summary>
    Public Function RecuperaTestataIntra(ByVal Chiave As Integer) As TestataRecordIntra
        Dim objDBConnection As New System.Data.Odbc.OdbcConnection

        Try
            objDBConnection.ConnectionString = Login.DBAziendaString
            objDBConnection.Open()

            Dim Ris As TestataRecordIntra = RecuperaTestataIntra(objDBConnection, Nothing, Chiave)

            objDBConnection.Close()

            Return Ris

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)

            Return Nothing

        Finally
            If Not objDBConnection.State = ConnectionState.Closed Then objDBConnection.Close()

        End Try

    End Function

End Class
