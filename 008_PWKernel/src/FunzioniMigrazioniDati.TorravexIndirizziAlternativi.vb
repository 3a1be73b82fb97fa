' Imports a customer's alternative addresses from the AS400 table ANICL00F into the PW address
' table an_enti_indi, keeping each pairing in tm_impindi under the key IZSUIN & "-" & customer
' code. One import function handles rows flagged IZATAN='A' and leaves their PW address annulled;
' the other handles every other row and updates or inserts it. Both split the raw street with
' Torravex_CalcolaIndirizzoCivico and resolve the nation through the alias Hashtable returned by
' Torravex_RecuperaInfoSincronizzazione, so that table must be built first. Every PW write goes
' through the DBDataTran passed in, and errors are logged and reported as False, "" or Nothing
' rather than thrown.
Imports System.Data.Odbc
Imports System.Web
Imports System.Math
Imports TelnoVan.TelnoVan
Imports TelnoVan.FunzioniUtility
Imports Ionic.Zip


Partial Public Class FunzioniMigrazioniDati


#Region "Funzioni elementi: Clienti (TORRAVEX)"
    ''' <summary>
    ''' Reads the customer's AS400 rows flagged IZATAN='A' and, for each one, makes sure a matching
    ''' PW address exists and is annulled. An existing mapped address is annulled in place. A
    ''' missing or stale one is inserted, annulled and mapped. Returns True only when every row
    ''' succeeds. Any exception stops the loop at the failing row and returns False, and this
    ''' function does not roll back DBDataTran itself.
    ''' </summary>
    Private Function Torravex_ImportazioneClientiASPW_AnnullaIndirizziAlternativi(ByRef DBAS400 As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal HashNazioni As Hashtable, ByVal CodiceCliente As String, ByVal ChiaveTask As Integer, ByVal CodiceTask As String) As Boolean
        Dim ReadAS400 As OdbcDataReader = Nothing
        Try

            Dim Funzioni As New FunzioniElementi(Login)
            Dim ContatoreRecord As Boolean = False

            ' IZCDCL selects the customer. Rows whose IZATAN is NULL match neither this query nor
            ' the one in the update function, because in SQL NULL <> 'A' is not true.
            Dim sSql As String = "SELECT * FROM COMVIP_DAT.ANICL00F WHERE IZCDCL=? and IZATAN='A'"
            Dim cmdAS400 As New OdbcCommand(sSql, DBAS400)
            ' Appending "" turns a Nothing customer code into an empty string, so the parameter is
            ' never null.
            cmdAS400.Parameters.AddWithValue("@IZCDCL", CodiceCliente & "")
            ReadAS400 = cmdAS400.ExecuteReader()
            While ReadAS400.Read()
                ' The same CStr(value & "") pattern is used for every column: it turns DBNull into
                ' an empty string before Trim.
                Dim CodiceAs400 As String = CStr(ReadAS400("IZSUIN") & "").ToString.Trim
                ' 82 is kept when the trimmed IZINNA value is not a key of HashNazioni. Otherwise
                ' the Codice of the stored ELRELIN_StrutturaNazione is converted to Integer.
                Dim Nazione As Integer = 82
                If HashNazioni.ContainsKey(CStr(ReadAS400("IZINNA") & "").ToString.Trim) Then
                    Nazione = HashNazioni(CStr(ReadAS400("IZINNA") & "").ToString.Trim).Codice
                End If
                Dim Indirizzo As String = ""
                Dim Civico As String = ""
                ' Civico stays "" when IZININ has no comma or its number part is longer than 10
                ' characters.
                Torravex_CalcolaIndirizzoCivico(CStr(ReadAS400("IZININ") & "").ToString.Trim, Indirizzo, Civico, ChiaveTask, CodiceTask)
                Dim Localita As String = CStr(ReadAS400("IZINLO") & "").ToString.Trim
                Dim Cap As String = CStr(ReadAS400("IZINRS") & "").ToString.Trim
                Dim Provincia As String = CStr(ReadAS400("IZINPR") & "").ToString.Trim
                Dim CodiceFiscale As String = CStr(ReadAS400("IZINCA") & "").ToString.Trim
                Dim Nazionalita As String = ""
                Dim RegimeFiscale As String = ""
                Dim Tipo As String = CStr(ReadAS400("IZNOIN") & "").ToString.Trim
                ' The phone is the text before the first space of the untrimmed IZNOIN. For
                ' example "0123 4567" gives "0123", and a value starting with a space gives "".
                Dim NumeroTelefono As String = CStr(ReadAS400("IZNOIN") & "").Split(" ")(0)
                ' The fax is the last 13 characters of IZNOIN. A value shorter than 13 characters
                ' gives an empty fax.
                Dim NumeroFax As String = If(CStr(ReadAS400("IZNOIN") & "").Length >= 13, CStr(ReadAS400("IZNOIN") & "").Substring(CStr(ReadAS400("IZNOIN") & "").Length - 13, 13), "")

                ' The PW queries reuse cmdAS400 but run on DBData inside DBDataTran, while the
                ' AS400 reader stays open on its own connection.
                sSql = "SELECT CODICEPEGASOWEB FROM tm_impindi WHERE CODICEAS400=?"
                cmdAS400 = New OdbcCommand(sSql, DBData, DBDataTran)
                ' The key joins the AS400 sub-code and the customer. For example IZSUIN "3" and
                ' customer "C100" give "3-C100", so equal sub-codes of different customers do not
                ' collide.
                cmdAS400.Parameters.AddWithValue("@CODICEAS400", CodiceAs400 & "-" & CodiceCliente)
                Dim CodiceIndirizzoPW As String = CStr(cmdAS400.ExecuteScalar() & "")
                'Verifico se è un indirizzo già inserito tramite l'importazione
                If CodiceIndirizzoPW <> "" Then
                    'Se è un indirizzo già inserito tramite l'importazione controllo se esiste ancora in PW: nel caso positivo lo annullo
                    'altrimenti lo creo
                    sSql = "SELECT COUNT(*) FROM an_enti_indi WHERE CODICE=?"
                    cmdAS400 = New OdbcCommand(sSql, DBData, DBDataTran)
                    cmdAS400.Parameters.AddWithValue("@CODICE", CodiceIndirizzoPW)
                    ' ExecuteScalar returns the COUNT(*) as Object, which is compared late-bound
                    ' with 0.
                    If cmdAS400.ExecuteScalar() > 0 Then
                        If Funzioni.AnnullaIndirizzo(DBData, DBDataTran, CodiceIndirizzoPW, CodiceCliente) = False Then
                            Throw New Exception("er_AnnullaIndirizzo")
                        End If
                    Else

                        ' The stale pairing is deleted before the new one is inserted, so that
                        ' only one tm_impindi row carries this CODICEAS400. With two rows, the
                        ' scalar lookup above could keep returning the dead address.
                        sSql = "DELETE FROM tm_impindi WHERE CODICEPEGASOWEB =? AND CODICEAS400=?"
                        cmdAS400 = New OdbcCommand(sSql, DBData, DBDataTran)
                        cmdAS400.Parameters.AddWithValue("@CODICEPEGASOWEB", CodiceIndirizzoPW)
                        cmdAS400.Parameters.AddWithValue("@CODICEAS400", CodiceAs400 & "-" & CodiceCliente)
                        cmdAS400.ExecuteNonQuery()

                        Dim IdDB As Integer = Funzioni.InserisciIndirizzo(DBData, DBDataTran, CodiceCliente, Cap, _
                                                                              Indirizzo, Civico, Localita, Provincia, _
                                                                              CodiceFiscale, Nazione, Nazionalita, RegimeFiscale, _
                                                                              "", "", "", "", Tipo, CodiceAs400 & "-" & CodiceCliente, NumeroTelefono, NumeroFax, "", FunzioniElementi.PrenotazioneSpedizione.Nessuna, "")
                        ' InserisciIndirizzo signals failure with a negative id. The exception
                        ' goes to the Catch, so the function returns False.
                        If IdDB < 0 Then
                            Throw New Exception("er_InserisciIndirizzo")
                        End If
                        ' The address is created and then annulled at once, so an annulled AS400
                        ' address still ends up in PW, but annulled.
                        If Funzioni.AnnullaIndirizzo(DBData, DBDataTran, IdDB, CodiceCliente) = False Then
                            Throw New Exception("er_AnnullaIndirizzo")
                        End If
                        ' The new id is stored as text in CODICEPEGASOWEB, matching the string
                        ' read back by the lookup on the next run.
                        sSql = "INSERT INTO tm_impindi(CODICEAS400,CODICEPEGASOWEB) VALUES(?,?)"
                        cmdAS400 = New OdbcCommand(sSql, DBData, DBDataTran)
                        cmdAS400.Parameters.AddWithValue("@CODICEAS400", CodiceAs400 & "-" & CodiceCliente)
                        cmdAS400.Parameters.AddWithValue("@CODICEPEGASOWEB", CStr(IdDB))
                        If cmdAS400.ExecuteNonQuery() <= 0 Then
                            Throw New Exception("er_InserisciIndirizzo2")
                        End If
                    End If
                Else
                    ' No pairing yet means the address was never imported. It takes the same
                    ' insert, annul and map steps as the stale case, minus the delete.
                    Dim IdDB As Integer = Funzioni.InserisciIndirizzo(DBData, DBDataTran, CodiceCliente, Cap, _
                                                                              Indirizzo, Civico, Localita, Provincia, _
                                                                              CodiceFiscale, Nazione, Nazionalita, RegimeFiscale, _
                                                                              "", "", "", "", Tipo, CodiceAs400 & "-" & CodiceCliente, NumeroTelefono, NumeroFax, "", FunzioniElementi.PrenotazioneSpedizione.Nessuna, "")
                    If IdDB < 0 Then
                        Throw New Exception("er_InserisciIndirizzo")
                    End If
                    If Funzioni.AnnullaIndirizzo(DBData, DBDataTran, IdDB, CodiceCliente) = False Then
                        Throw New Exception("er_AnnullaIndirizzo")
                    End If
                    sSql = "INSERT INTO tm_impindi(CODICEAS400,CODICEPEGASOWEB) VALUES(?,?)"
                    cmdAS400 = New OdbcCommand(sSql, DBData, DBDataTran)
                    cmdAS400.Parameters.AddWithValue("@CODICEAS400", CodiceAs400 & "-" & CodiceCliente)
                    cmdAS400.Parameters.AddWithValue("@CODICEPEGASOWEB", CStr(IdDB))
                    If cmdAS400.ExecuteNonQuery() <= 0 Then
                        Throw New Exception("er_InserisciIndirizzo2")
                    End If
                End If

            End While
            ' Closing here frees the reader before returning. The Finally block closes it again on
            ' both the success and the error path.
            ReadAS400.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, CodiceTask)
            Console.WriteLine(ex.Message)
            ' With ChiaveTask 0 the console waits for Enter before the function returns, so the
            ' message stays on screen.
            If ChiaveTask = 0 Then
                Console.ReadLine()
            End If
            Return False
        Finally
            If ReadAS400 IsNot Nothing Then ReadAS400.Close()
        End Try
    End Function
    ''' <summary>
    ''' Counterpart of the annulling function for rows whose IZATAN is not 'A'. A mapped address
    ''' that still exists in PW is updated with ModificaIndirizzo. Otherwise it is inserted and
    ''' mapped, and in neither case is it annulled. Returns True only if every row is processed.
    ''' </summary>
    Private Function Torravex_ImportazioneClientiASPW_AggiornaIndirizziAlternativi(ByRef DBAS400 As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal HashNazioni As Hashtable, ByVal CodiceCliente As String, ByVal ChiaveTask As Integer, ByVal CodiceTask As String) As Boolean
        Dim ReadAS400 As OdbcDataReader = Nothing
        Try

            Dim Funzioni As New FunzioniElementi(Login)
            Dim ContatoreRecord As Boolean = False

            ' Same per-customer query as for annulled addresses, with the opposite IZATAN filter.
            ' Together the two functions cover every row whose flag is not NULL.
            Dim sSql As String = "SELECT * FROM COMVIP_DAT.ANICL00F WHERE IZCDCL=? AND IZATAN<>'A'"
            Dim cmdAS400 As New OdbcCommand(sSql, DBAS400)
            cmdAS400.Parameters.AddWithValue("@IZCDCL", CodiceCliente & "")
            ReadAS400 = cmdAS400.ExecuteReader()
            While ReadAS400.Read()
                Dim CodiceAs400 As String = CStr(ReadAS400("IZSUIN") & "").ToString.Trim
                Dim Nazione As Integer = 82
                If HashNazioni.ContainsKey(CStr(ReadAS400("IZINNA") & "").ToString.Trim) Then
                    Nazione = HashNazioni(CStr(ReadAS400("IZINNA") & "").ToString.Trim).Codice
                End If
                Dim Indirizzo As String = ""
                Dim Civico As String = ""
                Torravex_CalcolaIndirizzoCivico(CStr(ReadAS400("IZININ") & "").ToString.Trim, Indirizzo, Civico, ChiaveTask, CodiceTask)
                Dim Localita As String = CStr(ReadAS400("IZINLO") & "").ToString.Trim
                Dim Cap As String = CStr(ReadAS400("IZINRS") & "").ToString.Trim
                Dim Provincia As String = CStr(ReadAS400("IZINPR") & "").ToString.Trim
                Dim CodiceFiscale As String = CStr(ReadAS400("IZINCA") & "").ToString.Trim
                Dim Nazionalita As String = ""
                Dim RegimeFiscale As String = ""
                ' Tipo keeps IZNOIN untrimmed here, while the annulling function trims it.
                Dim Tipo As String = CStr(ReadAS400("IZNOIN") & "")
                ' Same phone and fax split as for annulled addresses: IZNOIN shorter than 13
                ' characters gives an empty fax.
                Dim NumeroTelefono As String = CStr(ReadAS400("IZNOIN") & "").Split(" ")(0)
                Dim NumeroFax As String = If(CStr(ReadAS400("IZNOIN") & "").Length >= 13, CStr(ReadAS400("IZNOIN") & "").Substring(CStr(ReadAS400("IZNOIN") & "").Length - 13, 13), "")

                sSql = "SELECT CODICEPEGASOWEB FROM tm_impindi WHERE CODICEAS400=?"
                cmdAS400 = New OdbcCommand(sSql, DBData, DBDataTran)
                cmdAS400.Parameters.AddWithValue("@CODICEAS400", CodiceAs400 & "-" & CodiceCliente)
                ' An empty string means the pair was never imported. A NULL or missing result also
                ' becomes "" through the & "" concatenation.
                Dim CodiceIndirizzoPW As String = CStr(cmdAS400.ExecuteScalar() & "")
                'Verifico se è un indirizzo già inserito tramite l'importazione
                If CodiceIndirizzoPW <> "" Then
                    'Se è un indirizzo già inserito tramite l'importazione controllo se esiste ancora in PW: in caso positivo lo modifico
                    'altrimenti lo creo
                    sSql = "SELECT COUNT(*) FROM an_enti_indi WHERE CODICE=?"
                    cmdAS400 = New OdbcCommand(sSql, DBData, DBDataTran)
                    cmdAS400.Parameters.AddWithValue("@CODICE", CodiceIndirizzoPW)
                    If cmdAS400.ExecuteScalar() > 0 Then
                        ' The update passes the table name "an_enti_indi" and three Nothing
                        ' arguments. A False result becomes an exception, so the whole function
                        ' returns False.
                        If Funzioni.ModificaIndirizzo(DBData, DBDataTran, CodiceIndirizzoPW, Cap, _
                                                   Indirizzo, Civico, Localita, Provincia, _
                                                   CodiceFiscale, Nazione, Nazionalita, RegimeFiscale, _
                                                   "", "", "", Tipo, CodiceAs400 & "-" & CodiceCliente, NumeroTelefono, NumeroFax, "", FunzioniElementi.PrenotazioneSpedizione.Nessuna, "", "an_enti_indi", Nothing, Nothing, Nothing) = False Then
                            Throw New Exception("er_ModificaIndirizzo")
                        End If
                    Else

                        ' Drops the pairing to an address that no longer exists in PW before it is
                        ' recreated, keeping one tm_impindi row per key.
                        sSql = "DELETE FROM tm_impindi WHERE CODICEPEGASOWEB =? AND CODICEAS400=?"
                        cmdAS400 = New OdbcCommand(sSql, DBData, DBDataTran)
                        cmdAS400.Parameters.AddWithValue("@CODICEPEGASOWEB", CodiceIndirizzoPW)
                        cmdAS400.Parameters.AddWithValue("@CODICEAS400", CodiceAs400 & "-" & CodiceCliente)
                        cmdAS400.ExecuteNonQuery()

                        ' Unlike the annulled path, the recreated address is left active.
                        Dim IdDB As Integer = Funzioni.InserisciIndirizzo(DBData, DBDataTran, CodiceCliente, Cap, _
                                                                              Indirizzo, Civico, Localita, Provincia, _
                                                                              CodiceFiscale, Nazione, Nazionalita, RegimeFiscale, _
                                                                              "", "", "", "", Tipo, CodiceAs400 & "-" & CodiceCliente, NumeroTelefono, NumeroFax, "", FunzioniElementi.PrenotazioneSpedizione.Nessuna, "")
                        If IdDB < 0 Then
                            Throw New Exception("er_InserisciIndirizzo")
                        End If
                        sSql = "INSERT INTO tm_impindi(CODICEAS400,CODICEPEGASOWEB) VALUES(?,?)"
                        cmdAS400 = New OdbcCommand(sSql, DBData, DBDataTran)
                        cmdAS400.Parameters.AddWithValue("@CODICEAS400", CodiceAs400 & "-" & CodiceCliente)
                        cmdAS400.Parameters.AddWithValue("@CODICEPEGASOWEB", CStr(IdDB))
                        If cmdAS400.ExecuteNonQuery() <= 0 Then
                            Throw New Exception("er_InserisciIndirizzo2")
                        End If
                    End If
                Else
                    ' The first import of an active AS400 address: insert it, then record its new
                    ' id in tm_impindi.
                    Dim IdDB As Integer = Funzioni.InserisciIndirizzo(DBData, DBDataTran, CodiceCliente, Cap, _
                                                                              Indirizzo, Civico, Localita, Provincia, _
                                                                              CodiceFiscale, Nazione, Nazionalita, RegimeFiscale, _
                                                                              "", "", "", "", Tipo, CodiceAs400 & "-" & CodiceCliente, NumeroTelefono, NumeroFax, "", FunzioniElementi.PrenotazioneSpedizione.Nessuna, "")
                    If IdDB < 0 Then
                        Throw New Exception("er_InserisciIndirizzo")
                    End If
                    sSql = "INSERT INTO tm_impindi(CODICEAS400,CODICEPEGASOWEB) VALUES(?,?)"
                    cmdAS400 = New OdbcCommand(sSql, DBData, DBDataTran)
                    cmdAS400.Parameters.AddWithValue("@CODICEAS400", CodiceAs400 & "-" & CodiceCliente)
                    cmdAS400.Parameters.AddWithValue("@CODICEPEGASOWEB", CStr(IdDB))
                    If cmdAS400.ExecuteNonQuery() <= 0 Then
                        Throw New Exception("er_InserisciIndirizzo2")
                    End If
                End If

            End While
            ReadAS400.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, CodiceTask)
            Console.WriteLine(ex.Message)
            If ChiaveTask = 0 Then
                Console.ReadLine()
            End If
            Return False
        Finally
            If ReadAS400 IsNot Nothing Then ReadAS400.Close()
        End Try
    End Function
    ''' <summary>
    ''' Splits an AS400 street line at the first comma into street and house number. For example
    ''' "Via Roma, 12" gives "Via Roma" and "12", and "Via Roma, 12, int 3" gives "12" because later
    ''' parts are dropped. A blank input leaves both ByRef values as the caller passed them. Errors
    ''' clear both values and are logged, without the console pause used elsewhere.
    ''' </summary>
    Private Sub Torravex_CalcolaIndirizzoCivico(ByVal IndirizzoAS As String, ByRef Indirizzo As String, ByRef Civico As String, ByVal ChiaveTask As Integer, ByVal CodiceTask As String)
        Try
            If IndirizzoAS.ToString.Trim() <> "" Then
                ' The comma test runs on the trimmed text and the split on the raw text. Each part
                ' is trimmed afterwards, so the result is the same.
                If IndirizzoAS.ToString.Trim.IndexOf(",") <> -1 Then
                    Indirizzo = IndirizzoAS.ToString.Split(",")(0).Trim()
                    Civico = IndirizzoAS.ToString.Split(",")(1).Trim()
                Else
                    Indirizzo = IndirizzoAS.ToString.Trim()
                End If
            End If
            ' A number longer than 10 characters is discarded rather than cut. Without a comma,
            ' Civico keeps the value the caller passed in.
            If Civico.Length > 10 Then
                Civico = ""
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, CodiceTask)
            Console.WriteLine(ex.Message)
            ' On any exception, both outputs are reset to "", so callers always get strings back.
            Indirizzo = ""
            Civico = ""
        End Try
    End Sub
    ''' <summary>
    ''' Translates an AS400 currency code in two steps: velvoro_convcodas maps it to a nation code,
    ''' then an_nazioni gives that nation's currency. With no declared return type, the value comes
    ''' back as Object.
    ''' </summary>
    Private Function Torravex_CalcolaValuta(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ValutaAS As String, ByVal ChiaveTask As Integer, ByVal CodiceTask As String)
        ' An empty or blank ValutaAS skips both queries, and the function returns "".
        Try
            Dim Valuta As String = ""
            If ValutaAS.ToString.Trim() <> "" Then
                Dim CodiceNazioneValuta As String = ""
                Dim ssql As String
                ' Matches rows for the current company or with no company, and with an empty
                ' STATO. If several match, ExecuteScalar returns the CODICE of the first row the
                ' database yields.
                ssql = "SELECT CODICE FROM velvoro_convcodas WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND TABELLAAS='ancl200f' AND CAMPOAS='CDVAL' AND TABELLA='an_nazioni' AND CAMPO='CODICE' AND CODICEAS=?"
                Dim cmdPW As OdbcCommand = Nothing
                ' DBDataTran may be Nothing. The command is then built without a transaction, so
                ' this function also works outside an import transaction.
                If DBDataTran Is Nothing Then
                    cmdPW = New OdbcCommand(ssql, DBData)
                Else
                    cmdPW = New OdbcCommand(ssql, DBData, DBDataTran)
                End If
                cmdPW.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                cmdPW.Parameters.AddWithValue("@CODICEAS", ValutaAS.ToString.Trim())
                CodiceNazioneValuta = CStr(cmdPW.ExecuteScalar() & "").ToString().Trim()
                If (CodiceNazioneValuta & "").Trim() <> "" Then
                    ssql = "SELECT CODICEVALUTA FROM an_nazioni WHERE CODICE=?"
                    If DBDataTran Is Nothing Then
                        cmdPW = New OdbcCommand(ssql, DBData)
                    Else
                        cmdPW = New OdbcCommand(ssql, DBData, DBDataTran)
                    End If
                    cmdPW.Parameters.AddWithValue("@CODICE", CodiceNazioneValuta)
                    ' A nation code found in velvoro_convcodas with no an_nazioni row, or a NULL
                    ' CODICEVALUTA, gives "".
                    Valuta = CStr(cmdPW.ExecuteScalar() & "").ToString().Trim()
                Else
                    ' With no conversion row, the AS400 code itself is returned, untrimmed.
                    Valuta = ValutaAS
                End If
            End If
            Return Valuta
        Catch ex As Exception
            Utility.LogRecord(ex, CodiceTask)
            Console.WriteLine(ex.Message)
            If ChiaveTask = 0 Then
                Console.ReadLine()
            End If
            ' Errors return "", the same value as a blank input, so the caller cannot tell the two
            ' apart.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' A nation as loaded from an_nazioni_posit. AliasN records which alias string led to it.
    ''' Codice is a String, and the import functions convert it to Integer.
    ''' </summary>
    Structure ELRELIN_StrutturaNazione
        Dim Codice As String
        Dim Continente As String
        Dim AreaGeo As String
        Dim AliasN As String
    End Structure
    ''' <summary>
    ''' Builds the alias-to-nation Hashtable used by the address imports. It reads the company's
    ''' an_nazioni_alias rows, where each row maps up to four aliases (ALIAS1 to ALIAS4) to one
    ''' CODICENAZIONE. Each alias is resolved through Torravex_RecuperaInfoSincronizzazione_Nazioni.
    ''' On error it returns Nothing instead of a partial table.
    ''' </summary>
    Public Function Torravex_RecuperaInfoSincronizzazione(ByRef DBData As OdbcConnection, ByVal Azienda As String, ByVal ChiaveTask As Integer, ByVal CodiceTask As String) As Hashtable
        Try
            Dim HashNazioni As New Hashtable()

            Dim sSql As String = "SELECT * FROM an_nazioni_alias WHERE DITTA=?"
            Dim da As New OdbcDataAdapter(sSql, DBData)
            da.SelectCommand.Parameters.AddWithValue("@DITTA", Azienda & "")
            Dim dt As New DataTable
            ' The rows are loaded into a DataTable first and then read from memory. No reader
            ' stays open on DBData while the loop issues its own queries on that connection.
            da.Fill(dt)
            Dim dr As IDataReader = dt.CreateDataReader()

            While dr.Read()
                If CStr(dr("ALIAS1") & "").trim() <> "" Then
                    ' The first alias seen wins: a later row with the same alias is ignored. Keys
                    ' are stored trimmed, as the lookups trim them.
                    If Not HashNazioni.ContainsKey(CStr(dr("ALIAS1") & "").Trim) Then
                        Dim Nazione As ELRELIN_StrutturaNazione = Torravex_RecuperaInfoSincronizzazione_Nazioni(DBData, dr("CODICENAZIONE"), dr("ALIAS1"), ChiaveTask, CodiceTask)
                        ' Only nations with a Codice above 0 are added. A CODICENAZIONE with no
                        ' an_nazioni_posit row leaves Codice unset.
                        If Nazione.Codice > 0 Then
                            HashNazioni.Add(CStr(dr("ALIAS1") & "").Trim, Nazione)
                        End If
                    End If
                End If
                ' ALIAS2 to ALIAS4 follow the same rules as ALIAS1. Within one row the
                ' lower-numbered alias is checked first, and across rows the earlier row wins.
                If CStr(dr("ALIAS2") & "").trim() <> "" Then
                    If Not HashNazioni.ContainsKey(CStr(dr("ALIAS2") & "").Trim) Then
                        Dim Nazione As ELRELIN_StrutturaNazione = Torravex_RecuperaInfoSincronizzazione_Nazioni(DBData, dr("CODICENAZIONE"), dr("ALIAS2"), ChiaveTask, CodiceTask)
                        If Nazione.Codice > 0 Then
                            HashNazioni.Add(CStr(dr("ALIAS2") & "").Trim, Nazione)
                        End If
                    End If
                End If
                If CStr(dr("ALIAS3") & "").trim() <> "" Then
                    If Not HashNazioni.ContainsKey(CStr(dr("ALIAS3") & "").Trim) Then
                        Dim Nazione As ELRELIN_StrutturaNazione = Torravex_RecuperaInfoSincronizzazione_Nazioni(DBData, dr("CODICENAZIONE"), dr("ALIAS3"), ChiaveTask, CodiceTask)
                        If Nazione.Codice > 0 Then
                            HashNazioni.Add(CStr(dr("ALIAS3") & "").Trim, Nazione)
                        End If
                    End If
                End If
                If CStr(dr("ALIAS4") & "").trim() <> "" Then
                    If Not HashNazioni.ContainsKey(CStr(dr("ALIAS4") & "").Trim) Then
                        Dim Nazione As ELRELIN_StrutturaNazione = Torravex_RecuperaInfoSincronizzazione_Nazioni(DBData, dr("CODICENAZIONE"), dr("ALIAS4"), ChiaveTask, CodiceTask)
                        If Nazione.Codice > 0 Then
                            HashNazioni.Add(CStr(dr("ALIAS4") & "").Trim, Nazione)
                        End If
                    End If
                End If
            End While

            Return HashNazioni
        Catch ex As Exception
            Utility.LogRecord(ex, CodiceTask)
            Console.WriteLine(ex.Message)
            If ChiaveTask = 0 Then
                Console.ReadLine()
            End If
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads one nation's continent and area from an_nazioni_posit and tags it with the alias that
    ''' asked for it. No matching row gives a structure whose fields are all Nothing.
    ''' </summary>
    Private Function Torravex_RecuperaInfoSincronizzazione_Nazioni(ByRef DBData As OdbcConnection, ByVal CodiceNazione As String, ByVal CodiceNazioneOrigine As String, ByVal ChiaveTask As Integer, ByVal CodiceTask As String) As ELRELIN_StrutturaNazione
        Try
            Dim Nazione As New ELRELIN_StrutturaNazione

            ' Integer.Parse means only a number is placed into the SQL text. A non-numeric
            ' CODICENAZIONE throws and ends in the Catch.
            Dim sSql As String = "SELECT * FROM an_nazioni_posit WHERE CODICENAZIONE=" & Integer.Parse(CodiceNazione)
            Dim da As New OdbcDataAdapter(sSql, DBData)
            Dim dt As New DataTable
            da.Fill(dt)
            ' If several rows share the CODICENAZIONE, each one overwrites the fields, so the last
            ' row read is returned.
            For Each dr In dt.Rows
                Nazione.Codice = dr("CODICENAZIONE")
                Nazione.Continente = dr("CODICECONTINENTE")
                Nazione.AreaGeo = dr("CODICEAREA")
                Nazione.AliasN = CodiceNazioneOrigine
            Next

            Return Nazione
        Catch ex As Exception
            Utility.LogRecord(ex, CodiceTask)
            Console.WriteLine(ex.Message)
            If ChiaveTask = 0 Then
                Console.ReadLine()
            End If
            ' Returning Nothing from a Structure function yields a default instance with every
            ' field Nothing, the same as when no row matched.
            Return Nothing
        End Try
    End Function

#End Region

End Class
