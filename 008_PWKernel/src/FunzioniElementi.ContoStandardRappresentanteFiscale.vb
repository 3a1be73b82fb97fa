' Reads and writes financial parameters, default standard accounts, replacement elements and
' fiscal representatives in the company database over ODBC. Most operations come as overload sets:
' one opens its own connection (plus a transaction when it writes) and closes it, and the others
' take the caller's connection and optional transaction so the work can join a larger unit. Every
' method shown catches its own exceptions, logs them with Utility.LogRecord for Login.Utente, and
' returns False, Nothing, "" or -1 instead of rethrowing. Queries are limited to Login.Azienda's
' rows, and some also accept rows whose DITTA is empty or NULL.
Imports System.Data.Odbc


Partial Public Class FunzioniElementi


    ''' <summary>
    ''' Runs the restore in its own transaction. It commits only when the shared-connection overload
    ''' reports success, and rolls back otherwise. Returns True or False boxed as Object.
    ''' </summary>
    Public Function RipristinaParametroFinanziario(ByVal Codice As String) As Object
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()
            DBDataTran = DBdata.BeginTransaction

            ' The inner overload reports failure by returning False, not by throwing. Throwing
            ' here sends control to the Catch, which rolls back any partial update.
            If Not RipristinaParametroFinanziario(DBdata, DBDataTran, Codice) Then Throw New Exception("er_RipristinaParametroFinanziario")

            DBDataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            ' The transaction is still Nothing when Open or BeginTransaction failed, so there is
            ' nothing to roll back in that case.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)

            Return False
        Finally
            ' Closes the connection only when an exception skipped the Close in the Try block.
            ' After a normal Close the state is already Closed and this does nothing.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Resets the STATO flag on the parameter's rows in an_enti_pfin and then in an_enti_blk,
    ''' matching on code and current company. Each SetFlag call must return exactly 1. This overload
    ''' never commits or rolls back; the caller that owns the transaction decides.
    ''' </summary>
    Public Function RipristinaParametroFinanziario(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Codice As String) As Object
        Try
            ' The licence check runs before any update, so an invalid licence leaves both tables
            ' untouched.
            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            Dim WK_Ris As New Collections.Specialized.StringCollection

            ' Doubling single quotes keeps the code inside the SQL literal. For example, A'B is
            ' written as 'A''B'.
            WK_Ris.Add("CODICE='" & Replace(Codice, "'", "''") & "'")
            WK_Ris.Add("DITTA='" & Login.Azienda & "'")

            If Utility.SetFlag(DBdata, DBdataTran, "an_enti_pfin", "", "STATO", WK_Ris) <> 1 Then Throw New Exception("er_RipristinaParametroFinanziario")

            WK_Ris = New Collections.Specialized.StringCollection

            WK_Ris.Add("CODICE='" & Replace(Codice, "'", "''") & "'")
            WK_Ris.Add("DITTA='" & Login.Azienda & "'")

            ' The second table has its own error key, so the log shows whether the main row or the
            ' block data failed.
            If Utility.SetFlag(DBdata, DBdataTran, "an_enti_blk", "", "STATO", WK_Ris) <> 1 Then Throw New Exception("er_RipristinaParametroFinanziarioDatiBlocchi")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same open, commit or roll back, close pattern as the restore. Here the code is an Integer,
    ''' and it is appended to the error key to identify the failed parameter.
    ''' </summary>
    Public Function EliminaParametroFinanziario(ByVal Codice As Integer) As Object
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()
            DBDataTran = DBdata.BeginTransaction

            If Not EliminaParametroFinanziario(DBdata, DBDataTran, Codice) Then Throw New Exception("er_EliminaParametroFinanziario_" & Codice)

            DBDataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)

            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the parameter from an_enti_pfin and then from an_enti_blk. Rows are matched on the
    ''' numeric CODICE alone, written unquoted. Each DeleteRecord call must return exactly 1,
    ''' otherwise the method returns False and leaves rollback to the caller.
    ''' </summary>
    Public Function EliminaParametroFinanziario(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Codice As Integer) As Object
        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            Dim WK_Ris As New System.Collections.Specialized.StringCollection

            WK_Ris.Add("CODICE=" & Codice)
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_enti_pfin", WK_Ris, True) <> 1 Then Throw New Exception("er_EliminaParametroFinanziario")

            WK_Ris = New System.Collections.Specialized.StringCollection

            WK_Ris.Add("CODICE=" & Codice)
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_enti_blk", WK_Ris, True) <> 1 Then Throw New Exception("er_EliminaParametroFinanziarioDatiBlocchi")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function


    ''' <summary>
    ''' Opens a read-only connection without a transaction. Returns Nothing on any failure and ""
    ''' when no configuration row matches.
    ''' </summary>
    Public Function RecuperaContoStandardDefault(ByVal TipoElemento As String, ByVal Nazione As String) As String

        Dim Risultato As String
        Dim DBdata As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Risultato = RecuperaContoStandardDefault(DBdata, Nothing, TipoElemento, Nazione)

            DBdata.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Shortcut for callers that hold a connection but no transaction. Passes Nothing as the
    ''' transaction.
    ''' </summary>
    Public Function RecuperaContoStandardDefault(ByRef DBdata As Odbc.OdbcConnection, ByVal TipoElemento As String, ByVal Nazione As String) As String
        Try
            Return RecuperaContoStandardDefault(DBdata, Nothing, TipoElemento, Nazione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Chooses the default standard account for an element type and nation. First it classifies the
    ''' nation as Nessuno, Locale, Cee or ExtraCee. Then it selects pw_contstd_ele rows whose DITTA,
    ''' NAZIONE, LOCAEST and UE columns either match or hold a wildcard value. The most specific row
    ''' wins through the ORDER BY, and its CONTOSTANDARD is returned.
    ''' </summary>
    Public Function RecuperaContoStandardDefault(ByRef DBdata As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal TipoElemento As String, ByVal Nazione As String) As String
        Try
            Dim FunzioniA As New FunzioniAnagrafiche(Login)

            Dim NazioneRec As FunzioniAnagrafiche.Nazione
            NazioneRec = Nothing

            ' Any non-empty nation, "0" included, must resolve to a record with a non-blank code,
            ' otherwise the method returns Nothing. NazioneRec is read further down only under
            ' this same condition.
            If Nazione <> "" Then
                NazioneRec = FunzioniA.RecuperaNazione(DBdata, DBDataTran, Nazione)
                If If(CStr(NazioneRec.Codice), "").Trim = "" Then Throw New Exception("er_RecuperaNazione_" & Nazione)
            End If

            Dim LocaEst As FunzioniAnagrafiche.LocaEst
            LocaEst = FunzioniAnagrafiche.LocaEst.Nessuno
            ' The company's own nation counts as Locale before the EU check is made. An empty or
            ' "0" nation that is not the company's own stays Nessuno.
            If Nazione = Login.NazioneAzienda Then
                LocaEst = FunzioniAnagrafiche.LocaEst.Locale
            ElseIf Nazione <> "" AndAlso Nazione <> "0" Then
                If NazioneRec.UE Then
                    LocaEst = FunzioniAnagrafiche.LocaEst.Cee
                Else
                    LocaEst = FunzioniAnagrafiche.LocaEst.ExtraCee
                End If
            End If

            Dim Stm As String = "SELECT * FROM pw_contstd_ele WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            Stm = Stm & " AND TIPOELEMENTO='" & Utility.ValidateString(TipoElemento, TelnoVan.TelnoVan.MatchType.Uguale) & "'"
            ' Rows with an empty, NULL or '0' NAZIONE act as wildcards and match every nation.
            Stm = Stm & " AND (NAZIONE IS NULL OR NAZIONE='' OR NAZIONE='0'"
            If Nazione <> "" Then Stm = Stm & " OR NAZIONE='" & Utility.ValidateString(Nazione, TelnoVan.TelnoVan.MatchType.Uguale) & "'"
            Stm = Stm & ")"
            ' The enum is written as its numeric value. LOCAEST 0 always qualifies, and when the
            ' class is neither Nessuno nor Locale the value 2 also qualifies.
            Stm = Stm & " AND (LOCAEST=" & LocaEst & " OR LOCAEST=" & 0
            If LocaEst <> FunzioniAnagrafiche.LocaEst.Nessuno AndAlso LocaEst <> FunzioniAnagrafiche.LocaEst.Locale Then Stm = Stm & " OR LOCAEST=" & 2
            Stm = Stm & ")"
            ' UE=0 rows always match. With a nation given, rows with UE=1 are added for EU nations
            ' and rows with UE=2 for the others.
            Stm = Stm & " AND (UE=0"
            If Nazione <> "" Then
                If NazioneRec.UE Then Stm = Stm & " OR UE=1" _
                Else Stm = Stm & " OR UE=2"
            End If
            Stm = Stm & ")"


            ' Descending order puts a specific TIPOELEMENTO, NAZIONE, LOCAEST, UE or DITTA ahead
            ' of empty-string and zero wildcards. The priority is nation first, then LOCAEST, UE
            ' and company. For example, a row with NAZIONE='X' is read before a NAZIONE='' row for
            ' the same element type.
            Stm = Stm & " ORDER BY TIPOELEMENTO DESC, NAZIONE DESC, LOCAEST DESC, UE DESC, DITTA DESC"

            Dim Comando As Odbc.OdbcCommand = Nothing
            ' The transaction is attached only when the caller passed one, because a command on a
            ' connection with a pending transaction must be enlisted in it.
            If DBDataTran Is Nothing Then Comando = New Odbc.OdbcCommand(Stm, DBdata) _
            Else Comando = New Odbc.OdbcCommand(Stm, DBdata, DBDataTran)

            Using MyRs As Odbc.OdbcDataReader = Comando.ExecuteReader


            Dim ContoStandard As String = ""

            While (MyRs.Read())
                ' Only the first, most specific row is read. A NULL CONTOSTANDARD cannot be
                ' converted to String, so that case ends in the Catch and returns Nothing.
                ContoStandard = MyRs("CONTOSTANDARD")
                Exit While
            End While
            MyRs.Close()

            Return ContoStandard
            End Using
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Shortcut without a transaction. Returns "" on failure.
    ''' </summary>
    Public Function RecuperaElementoSostitutivo(ByRef DBdata As OdbcConnection, ByVal Codice As String,
                                                Optional ByVal DataObsolescenza As Integer = 0) As String
        Try
            Return RecuperaElementoSostitutivo(DBdata, Nothing, Codice, DataObsolescenza)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Follows the chain of replacement elements. An element whose non-zero DataObsolescenza is on
    ''' or before the reference date is replaced by its CodElemSost, checked recursively with the
    ''' same reference date. A current element returns its own code. An obsolete element with no
    ''' replacement returns "", which is the same value returned on any error.
    ''' </summary>
    Public Function RecuperaElementoSostitutivo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String,
                                                Optional ByVal DataObsolescenza As Integer = 0) As String
        Try
            Dim AnagraficaElementi As AnagraficaElementi
            AnagraficaElementi = PrelevaAnagraficaElementi(DBdata, DBdataTran, Codice, ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
            If If(AnagraficaElementi.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Codice)

            ' When no date is supplied, today's date is used as a year-month-day integer, so it
            ' can be compared numerically with DataObsolescenza.
            If DataObsolescenza = 0 Then DataObsolescenza = Date.Now.ToString("yyyMMdd")

            Dim DataObsolescenzaPiano As Integer = AnagraficaElementi.AttributiFinanziari.DataObsolescenza

            ' A plan date of 0 means the element never becomes obsolete, whatever the reference
            ' date.
            If DataObsolescenzaPiano <> 0 AndAlso DataObsolescenza >= DataObsolescenzaPiano Then
                If If(AnagraficaElementi.AttributiFinanziari.CodElemSost, "").Trim <> "" Then
                    Return RecuperaElementoSostitutivo(DBdata, DBdataTran, AnagraficaElementi.AttributiFinanziari.CodElemSost, DataObsolescenza)
                Else
                    Return ""
                End If
            Else
                Return Codice
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Copies the DataRow the enumerator currently points at into a RappresentanteFiscale, reading
    ''' each column by name. The caller must call MoveNext first. A missing column or a failed
    ''' conversion returns Nothing.
    ''' </summary>
    Public Function RiempiStrutturaRappresentanteFiscale(ByVal RigheDati As IEnumerator) As RappresentanteFiscale
        Try
            Return New RappresentanteFiscale With {
                .Inuse = RigheDati.Current("INUSE"),
                .UserInuse = RigheDati.Current("USERINUSE"),
                .PrgInuse = RigheDati.Current("PRGINUSE"),
                .PWData = RigheDati.Current("PWDATA"),
                .PWUtente = RigheDati.Current("PWUTENTE"),
                .PWProgramma = RigheDati.Current("PWPROGRAMMA"),
                .Stato = RigheDati.Current("STATO"),
                .Chiave = RigheDati.Current("CHIAVE"),
                .Elemento = RigheDati.Current("ELEMENTO"),
                .TipoElemento = RigheDati.Current("TIPOELEMENTO"),
                .Denominazione = RigheDati.Current("DENOMINAZIONE"),
                .Nazione = RigheDati.Current("NAZIONE"),
                .PartitaIva = RigheDati.Current("PARTITAIVA"),
                .CodiceFiscale = RigheDati.Current("CODICEFISCALE"),
                .Persona = RigheDati.Current("PERSONA"),
                .Nome = RigheDati.Current("NOME"),
                .Cognome = RigheDati.Current("COGNOME"),
                .Titolo = RigheDati.Current("TITOLO"),
                .CodEori = RigheDati.Current("CODEORI")
            }

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection without a transaction and delegates to the overload that takes one.
    ''' </summary>
    Public Function PrelevaAnagraficaRappresentanteFiscale(ByVal Chiave As Integer) As RappresentanteFiscale
        Dim DBdata As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim AnagraficaDocumenti As RappresentanteFiscale
            AnagraficaDocumenti = PrelevaAnagraficaRappresentanteFiscale(DBdata, Nothing, Chiave)

            DBdata.Close()
            Return AnagraficaDocumenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Shortcut for callers that hold a connection but no transaction.
    ''' </summary>
    Public Function PrelevaAnagraficaRappresentanteFiscale(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As RappresentanteFiscale
        Try
            Return PrelevaAnagraficaRappresentanteFiscale(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads the fiscal representative with the given numeric CHIAVE from the current company's
    ''' rows or from shared rows with an empty or NULL DITTA. Returns Nothing when no row matches.
    ''' </summary>
    Public Function PrelevaAnagraficaRappresentanteFiscale(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                                           ByVal Chiave As Integer) As RappresentanteFiscale
        Try
            Dim AnagraficaRappresentanteFiscale As RappresentanteFiscale
            AnagraficaRappresentanteFiscale = Nothing

            Dim Stm As String
            Stm = "SELECT * FROM an_enti_rappf WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND CHIAVE=" & Chiave

            Dim Comando As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then Comando = New Odbc.OdbcCommand(Stm, DBdata) _
            Else Comando = New Odbc.OdbcCommand(Stm, DBdata, DBdataTran)

            Dim MyList As New Odbc.OdbcDataAdapter(Comando)
            Dim MyDati As New DataTable
            MyList.Fill(MyDati)

            Dim MyEnum As IEnumerator
            MyEnum = MyDati.Rows.GetEnumerator()

            ' Each row overwrites the previous result, so if several rows match, the last one the
            ' adapter returned is kept.
            While MyEnum.MoveNext
                AnagraficaRappresentanteFiscale = RiempiStrutturaRappresentanteFiscale(MyEnum)
            End While

            Return AnagraficaRappresentanteFiscale
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and looks up the representative linked to an element code.
    ''' </summary>
    Public Function PrelevaAnagraficaRappresentanteFiscaleDaElemento(ByVal CodiceElemento As String) As RappresentanteFiscale
        Dim DBdata As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim AnagraficaDocumenti As RappresentanteFiscale
            AnagraficaDocumenti = PrelevaAnagraficaRappresentanteFiscaleDaElemento(DBdata, Nothing, CodiceElemento)

            DBdata.Close()
            Return AnagraficaDocumenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Shortcut for callers that hold a connection but no transaction.
    ''' </summary>
    Public Function PrelevaAnagraficaRappresentanteFiscaleDaElemento(ByRef DBdata As Odbc.OdbcConnection, ByVal CodiceElemento As String) As RappresentanteFiscale
        Try
            Return PrelevaAnagraficaRappresentanteFiscaleDaElemento(DBdata, Nothing, CodiceElemento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function PrelevaAnagraficaRappresentanteFiscaleDaElemento(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                                           ByVal CodiceElemento As String) As RappresentanteFiscale
        Try
            Dim AnagraficaRappresentanteFiscale As RappresentanteFiscale
            AnagraficaRappresentanteFiscale = Nothing

            Dim Stm As String
            ' ELEMENTO is bound through the ? placeholder instead of being concatenated, so quotes
            ' in the code need no escaping.
            Stm = "SELECT * FROM an_enti_rappf WHERE  (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND ELEMENTO = ?"

            Dim Comando As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then Comando = New Odbc.OdbcCommand(Stm, DBdata) _
            Else Comando = New Odbc.OdbcCommand(Stm, DBdata, DBdataTran)
            ' ODBC parameters are positional, so the name is only a label. A Nothing code is sent
            ' as "", which matches only rows with an empty ELEMENTO.
            Comando.Parameters.AddWithValue("@ELEMENTO", If(CodiceElemento, ""))

            Dim MyList As New Odbc.OdbcDataAdapter(Comando)
            Dim MyDati As New DataTable
            MyList.Fill(MyDati)

            Dim MyEnum As IEnumerator
            MyEnum = MyDati.Rows.GetEnumerator()

            ' As in the lookup by key, the last matching row wins.
            While MyEnum.MoveNext
                AnagraficaRappresentanteFiscale = RiempiStrutturaRappresentanteFiscale(MyEnum)
            End While

            Return AnagraficaRappresentanteFiscale
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts a fiscal representative in its own transaction. The positive value from the inner
    ''' call is committed and returned. Any result of zero or less, or any exception, rolls back and
    ''' returns -1.
    ''' </summary>
    Public Function InserisciRappresentanteFiscale(ByVal TipoElemento As String, ByVal Elemento As String, ByVal Denominazione As String, ByVal Nazione As Integer, ByVal PartitaIva As String, ByVal CodiceFiscale As String, ByVal Persona As String, ByVal Nome As String, ByVal Cognome As String, ByVal Titolo As String, ByVal CodEori As String) As Integer
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()
            DBDataTran = DBdata.BeginTransaction

            Dim Ris As Integer = InserisciRappresentanteFiscale(DBdata, DBDataTran, TipoElemento, Elemento, Denominazione, Nazione, PartitaIva, CodiceFiscale, Persona, Nome, Cognome, Titolo, CodEori)
            If Ris <= 0 Then Throw New Exception("er_InserisciRappresentanteFiscale")

            DBDataTran.Commit()
            DBdata.Close()

            Return Ris
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)

            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Delegates to InserisciRappresentanteFiscale_Dati and turns any non-positive result into a
    ''' logged error and -1. It never commits or rolls back, so the caller's transaction stays in
    ''' charge.
    ''' </summary>
    Public Function InserisciRappresentanteFiscale(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal TipoElemento As String, ByVal Elemento As String, ByVal Denominazione As String, ByVal Nazione As Integer, ByVal PartitaIva As String, ByVal CodiceFiscale As String, ByVal Persona As String, ByVal Nome As String, ByVal Cognome As String, ByVal Titolo As String, ByVal CodEori As String) As Integer
        Try
            Dim Ris As Integer = InserisciRappresentanteFiscale_Dati(DBdata, DBdataTran, TipoElemento, Elemento, Denominazione, Nazione, PartitaIva, CodiceFiscale, Persona, Nome, Cognome, Titolo, CodEori)
            If Ris <= 0 Then Throw New Exception("er_InserisciRappresentanteFiscale_Dati")

            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return -1
        End Try
    End Function

End Class
