' Reads, inserts, updates and deletes header rows in dt_intra_doc_head, and maps rows of the
' related line records into RigaRecordIntra objects. Reads only see rows whose DITTA is empty,
' null or the logged-in company, and whose STATO is empty or null. Most operations come as
' overload pairs. The outer overload supplies the connection, and for writes also a transaction
' that it commits or rolls back. The inner overload works on a caller-supplied connection and
' optional transaction, so several calls can share one unit of work. Every method catches its own
' exceptions, logs them with Utility.LogRecord, and reports failure by returning Nothing, -1 or
' False instead of rethrowing.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Math
Imports System.IO
Imports System.Linq.Enumerable

Partial Public Class FunzioniContabilita


    ''' <summary>
    ''' Reads on the caller's connection with no transaction: passing Nothing makes the inner
    ''' overload build a plain command.
    ''' </summary>
    Public Function RecuperaTestataIntra(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As TestataRecordIntra
        Try
            Return RecuperaTestataIntra(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the header with key Chiave, or Nothing when no visible row matches or an error
    ''' occurs. If more than one row matched, the loop would keep the last one mapped.
    ''' </summary>
    Public Function RecuperaTestataIntra(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As TestataRecordIntra
        Try
            Dim myTestataIntra As New TestataRecordIntra
            ' The new instance is thrown away at once, so a query with no rows returns Nothing
            ' instead of an empty object.
            myTestataIntra = Nothing
            Dim SQLString As String
            ' Only the company is a bound parameter. The integer key is concatenated into the
            ' text, so it can only contribute digits and a sign.
            SQLString = "SELECT * FROM dt_intra_doc_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)" + _
                        " AND (STATO IS NULL OR STATO='')"
            SQLString += " AND CHIAVE=" & Chiave

            Dim RestDataCmd As OdbcCommand = New OdbcCommand(SQLString, DBdata)
            ' When a transaction is open on the connection, the command must be bound to it or
            ' ADO.NET refuses to execute it. This also lets the read see rows written earlier in
            ' that transaction.
            If DBdataTran IsNot Nothing Then
                RestDataCmd = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            ' An unset company becomes an empty string, so the filter then matches only rows with
            ' no company.
            RestDataCmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim RestDataAD As OdbcDataAdapter = New OdbcDataAdapter(RestDataCmd)
            Dim RestDataDT As DataTable = New DataTable
            ' All matching rows are loaded into memory first, then walked with the enumerator the
            ' mapping function expects.
            RestDataAD.Fill(RestDataDT)
            Dim RestDataEnum As IEnumerator = RestDataDT.Rows.GetEnumerator()

            While RestDataEnum.MoveNext()
                myTestataIntra = RiempiStrutturaTestataRecordIntra(RestDataEnum)
            End While

            Return myTestataIntra
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection from Login.DBAziendaString, reads without a transaction and
    ''' closes it. The Finally block closes the connection when an exception skips the explicit
    ''' Close.
    ''' </summary>
    Public Function RecuperaListaTestataIntraDaKEstrazione(ByVal KEstrazione As Integer) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' The empty list created here is immediately replaced by the inner call's result,
            ' which may be Nothing on error.
            Dim retListaTestata As New ArrayList
            retListaTestata = RecuperaListaTestataIntraDaKEstrazione(DBdata, Nothing, KEstrazione)

            DBdata.Close()

            Return retListaTestata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same read on a connection the caller already opened, outside any transaction.
    ''' </summary>
    Public Function RecuperaListaTestataIntraDaKEstrazione(ByRef DBdata As OdbcConnection, ByVal KEstrazione As Integer) As ArrayList
        Try
            Return RecuperaListaTestataIntraDaKEstrazione(DBdata, Nothing, KEstrazione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every visible header of extraction KEstrazione as an ArrayList of
    ''' TestataRecordIntra, sorted by NUMDOC and then DATADOC. The list is empty when nothing
    ''' matches; the method returns Nothing on error.
    ''' </summary>
    Public Function RecuperaListaTestataIntraDaKEstrazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KEstrazione As Integer) As ArrayList
        Try
            Dim retListaTestata As New ArrayList
            Dim SQLString As String
            SQLString = "SELECT * FROM dt_intra_doc_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)" + _
                        " AND (STATO IS NULL OR STATO='')"
            SQLString += " AND KESTRAZIONE=" & KEstrazione
            SQLString += " ORDER BY NUMDOC,DATADOC"

            Dim RestDataCmd As OdbcCommand = New OdbcCommand(SQLString, DBdata)
            If DBdataTran IsNot Nothing Then
                RestDataCmd = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            RestDataCmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim RestDataAD As OdbcDataAdapter = New OdbcDataAdapter(RestDataCmd)
            Dim RestDataDT As DataTable = New DataTable
            RestDataAD.Fill(RestDataDT)
            Dim RestDataEnum As IEnumerator = RestDataDT.Rows.GetEnumerator()

            While RestDataEnum.MoveNext()
                ' Each row is mapped while the enumerator is positioned on it, so the mapping call
                ' must not advance the enumerator itself.
                retListaTestata.Add(RiempiStrutturaTestataRecordIntra(RestDataEnum))
            End While

            Return retListaTestata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Standalone insert: opens a connection, starts a transaction, delegates to the transactional
    ''' overload, and commits only if a positive key came back. Returns the new CHIAVE, or -1 after
    ''' rolling back.
    ''' </summary>
    Public Function InserisciTestataRecordIntra(ByVal KEstrazione As Integer, _
                                                ByVal KRegConta As Integer, ByVal NumRegConta As Integer, _
                                                ByVal CodCausCont As String, ByVal CodRegIva As String, _
                                                ByVal KFatt As Integer, ByVal NumFattura As String, ByVal NumProtocollo As String, _
                                                ByVal DataDoc As Integer, ByVal DataCompetenza As Integer, _
                                                ByVal CodElemento As String, ByVal RagioneSociale As String, ByVal CodIsoNazioneEle As String, ByVal PartitaIva As String, _
                                                ByVal ValutaStatoForn As String, ByVal ValutaDoc As String, ByVal CambioDoc As Decimal, _
                                                ByVal CodNaturaTransazione As String, ByVal CodCondConsegna As String, ByVal CodModoTrasporto As String, _
                                                ByVal CosIsoEleOrigine As String, ByVal ProvinciaOrigine As String, ByVal CodCausVenAcq As String, _
                                                ByVal ImportoTotale As Decimal, ByVal ImportoTotaleVa As Decimal, ByVal CodiceServizio As Integer, _
                                                ByVal ModErogazione As String, ByVal ModIncasso As String, ByVal Rettifica As Boolean, _
                                                ByVal AnnoRifRett As Integer, ByVal MeseRifRett As Integer, ByVal ProtocolloRifRett As String, ByVal CodSezDoganaRett As String) As Integer
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            Dim retChiave As Integer = InserisciTestataRecordIntra(DBData, DBDataTran, KEstrazione, KRegConta, NumRegConta, _
                                                                   CodCausCont, CodRegIva, KFatt, NumFattura, NumProtocollo, _
                                                                   DataDoc, DataCompetenza, CodElemento, RagioneSociale, CodIsoNazioneEle, PartitaIva, ValutaStatoForn, _
                                                                   ValutaDoc, CambioDoc, CodNaturaTransazione, CodCondConsegna, CodModoTrasporto, _
                                                                   CosIsoEleOrigine, ProvinciaOrigine, CodCausVenAcq, _
                                                                   ImportoTotale, ImportoTotaleVa, CodiceServizio, ModErogazione, ModIncasso, Rettifica, _
                                                                   AnnoRifRett, MeseRifRett, ProtocolloRifRett, CodSezDoganaRett)

            ' The inner overload signals failure with -1, or 0 when the key could not be read
            ' back. A non-positive key is turned into an exception so that control reaches the
            ' rollback.
            If retChiave <= 0 Then Throw New Exception("er_InserisciTestataRecordIntra")

            DBDataTran.Commit()
            DBData.Close()

            Return retChiave
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            ' The transaction is still Nothing if opening the connection or starting the
            ' transaction failed, so there is nothing to roll back.
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserts one header on the caller's connection and transaction and returns its key, 0 if it
    ''' could not be read back, or -1 on error. Committing is left to the caller. NumFattura is
    ''' stored in NUMDOC, NumProtocollo in NUMPRIVA and CodElemento in ELEMENTO.
    ''' </summary>
    Public Function InserisciTestataRecordIntra(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                ByVal KEstrazione As Integer, _
                                                ByVal KRegConta As Integer, ByVal NumRegConta As Integer, _
                                                ByVal CodCausCont As String, ByVal CodRegIva As String, _
                                                ByVal KFatt As Integer, ByVal NumFattura As String, ByVal NumProtocollo As String, _
                                                ByVal DataDoc As Integer, ByVal DataCompetenza As Integer, _
                                                ByVal CodElemento As String, ByVal RagioneSociale As String, ByVal CodIsoNazioneEle As String, ByVal PartitaIva As String, _
                                                ByVal ValutaStatoForn As String, ByVal ValutaDoc As String, ByVal CambioDoc As Decimal, _
                                                ByVal CodNaturaTransazione As String, ByVal CodCondConsegna As String, ByVal CodModoTrasporto As String, _
                                                ByVal CosIsoEleOrigine As String, ByVal ProvinciaOrigine As String, ByVal CodCausVenAcq As String, _
                                                ByVal ImportoTotale As Decimal, ByVal ImportoTotaleVa As Decimal, ByVal CodiceServizio As Integer, _
                                                ByVal ModErogazione As String, ByVal ModIncasso As String, ByVal Rettifica As Boolean, _
                                                ByVal AnnoRifRett As Integer, ByVal MeseRifRett As Integer, ByVal ProtocolloRifRett As String, ByVal CodSezDoganaRett As String) As Integer
        Try
            ' Without a valid license no row is written. The exception thrown here ends in the
            ' catch and produces -1.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            Dim SQLQuery As String = ""
            Dim DBCmd As OdbcCommand = Nothing

            ' The VALUES list below is positional. A column added or moved here needs its value at
            ' the same position further down.
            SQLQuery = "INSERT INTO dt_intra_doc_head (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA," + _
                       "DITTA,STATO,CHIAVE,KESTRAZIONE,KREGCONTA,NUMREGCONTA,CODCAUSCONT,CODREGIVA,KFATT,NUMDOC,NUMPRIVA,DATADOC,DATACOMPETENZA,ELEMENTO,RAGIONESOCIALE," + _
                       "CODISONAZELE,PARTITAIVA,"
            SQLQuery += " VALUTASTATOFORN,VALUTADOC,CAMBIODOC,NATURATRANSAZIONE,CONDIZIONECONSEGNA,MODOTRASPORTO,CODISOELEORIGINE,PROVINCIAORIGINE,CODCAUSACQVEN,VATOT,VATOTVA,CODSERVIZIO,MODEROGAZ,MODINCASSO,RETTIFICA,ANNORIFRETT,MESERIFRETT,PROTOCOLLORETT,CODSEZDOGANARETT,PWINUSER,PWINDATE)"
            ' INUSE is written as 0 and PRGINUSE as empty. The ? markers are positional and are
            ' bound in the order of the three AddWithValue calls: session id for USERINUSE, then
            ' user, then program. The parameter names are not used for matching.
            SQLQuery += " VALUES(0,?,'',"
            SQLQuery += "CURRENT_TIMESTAMP,?,?,"
            ' DITTA is set to the current company and STATO to empty, so the Recupera queries in
            ' this class can see the new row.
            SQLQuery += "'" + Utility.ValidateString(Login.Azienda, MatchType.AlphaNumeric) + "','',"
            ' The key is computed inside the insert as the highest existing CHIAVE plus one, or 1
            ' on an empty table. For example, stored keys up to 41 give 42.
            SQLQuery += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_intra_doc_head AS NEWK),"
            SQLQuery += KEstrazione & ","
            SQLQuery += KRegConta & ","
            SQLQuery += NumRegConta & ","
            SQLQuery += "'" + Utility.ValidateString(CodCausCont, MatchType.AlphaNumeric) + "',"
            SQLQuery += "'" + Utility.ValidateString(CodRegIva, MatchType.AlphaNumeric) + "',"
            SQLQuery += KFatt & ","
            SQLQuery += "'" + Utility.ValidateString(NumFattura, MatchType.AlphaNumeric) + "',"
            SQLQuery += "'" + Utility.ValidateString(NumProtocollo, MatchType.AlphaNumeric) + "',"
            SQLQuery += DataDoc & ","
            SQLQuery += DataCompetenza & ","
            SQLQuery += "'" + Utility.ValidateString(CodElemento, MatchType.AlphaNumeric) + "',"
            SQLQuery += "'" + Utility.ValidateString(RagioneSociale, MatchType.AlphaNumeric) + "',"
            SQLQuery += "'" + Utility.ValidateString(CodIsoNazioneEle, MatchType.AlphaNumeric) + "',"
            SQLQuery += "'" + Utility.ValidateString(PartitaIva, MatchType.AlphaNumeric) + "',"
            SQLQuery += "'" + Utility.ValidateString(ValutaStatoForn, MatchType.AlphaNumeric) + "',"
            SQLQuery += "'" + Utility.ValidateString(ValutaDoc, MatchType.AlphaNumeric) + "',"
            ' The rate is rounded to 6 decimals and formatted with the current culture, then a
            ' decimal comma is swapped for a dot to form a valid SQL literal. For example,
            ' 1,2345678 becomes 1.234568.
            SQLQuery += Round(CambioDoc, 6).ToString.Replace(",", ".") + ","
            SQLQuery += "'" + Utility.ValidateString(CodNaturaTransazione, MatchType.AlphaNumeric) + "',"
            SQLQuery += "'" + Utility.ValidateString(CodCondConsegna, MatchType.AlphaNumeric) + "',"
            SQLQuery += "'" + Utility.ValidateString(CodModoTrasporto, MatchType.AlphaNumeric) + "',"
            SQLQuery += "'" + Utility.ValidateString(CosIsoEleOrigine, MatchType.AlphaNumeric) + "',"
            SQLQuery += "'" + Utility.ValidateString(ProvinciaOrigine, MatchType.AlphaNumeric) + "',"
            SQLQuery += "'" + Utility.ValidateString(CodCausVenAcq, MatchType.AlphaNumeric) + "',"
            ' Amounts are rounded to 2 decimals with Math.Round's default round-half-to-even, so
            ' 1234.565 becomes 1234.56 and 1234.575 becomes 1234.58.
            SQLQuery += Round(ImportoTotale, 2).ToString.Replace(",", ".") + ","
            SQLQuery += Round(ImportoTotaleVa, 2).ToString.Replace(",", ".") + ","
            SQLQuery += CodiceServizio & ","
            SQLQuery += "'" + Utility.ValidateString(ModErogazione, MatchType.AlphaNumeric) + "',"
            SQLQuery += "'" + Utility.ValidateString(ModIncasso, MatchType.AlphaNumeric) + "',"
            ' The correction flag is stored as an integer produced by
            ' Utility.Convert_BooleanToInt.
            SQLQuery += Utility.Convert_BooleanToInt(Rettifica) & ","
            SQLQuery += AnnoRifRett & "," & MeseRifRett & ","
            SQLQuery += "'" + Utility.ValidateString(ProtocolloRifRett, MatchType.AlphaNumeric) + "',"
            SQLQuery += "'" + Utility.ValidateString(CodSezDoganaRett, MatchType.AlphaNumeric) + "',"
            SQLQuery += "'" + Utility.ValidateString(Login.Utente, MatchType.AlphaNumeric) + "',"
            ' PWINDATE is an 8-digit year-month-day number taken from the local clock of the
            ' machine running this code.
            SQLQuery += DateTime.Now.ToString("yyyyMMdd") + ")"

            DBCmd = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            DBCmd.Parameters.AddWithValue("@USERINUSE", If(Login.SessionID, ""))
            DBCmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            DBCmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))

            ' Anything other than exactly one affected row is treated as a failed insert.
            If DBCmd.ExecuteNonQuery() <> 1 Then Throw New Exception("ER_InserisciTestataRecordIntra")

            Dim retChiave As Integer = 0
            ' The key is read back as the highest CHIAVE tagged with this session's id. The query
            ' runs inside the same transaction so the uncommitted row is visible.
            SQLQuery = "SELECT MAX(CHIAVE) FROM dt_intra_doc_head WHERE USERINUSE=?"
            DBCmd = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            DBCmd.Parameters.AddWithValue("@USERINUSE", If(Login.SessionID, ""))
            ' Appending an empty string turns a null or DBNull result into "", which leaves
            ' retChiave at 0; the outer overload treats 0 as a failure.
            Dim tmpretChiave As String = DBCmd.ExecuteScalar() & ""
            If tmpretChiave <> "" Then retChiave = Integer.Parse(tmpretChiave)

            Return retChiave
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Standalone update with two connections to the same database: DBData serves only the lookups,
    ''' and DBDataProcedura carries the transaction that is committed when the inner call returns
    ''' True.
    ''' </summary>
    Public Function ModificaTestataRecordIntra(ByVal Chiave As Integer, _
                                               ByVal CodNaturaTransazione As String, ByVal CodCondConsegna As String, ByVal CodModoTrasporto As String, _
                                               ByVal CodiceServizio As Integer, ByVal ModErogazione As String, _
                                               ByVal ModIncasso As String, ByVal AnnoRifRett As Integer, ByVal MeseRifRett As Integer, _
                                               ByVal ProtocolloRifRett As String, ByVal CodSezDogana As String, _
                                               ByVal Fornitore As String, ByVal NazProvenienza As String, ByVal ProvinciaOrigine As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataProcedura As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataProcedura.ConnectionString = Login.DBAziendaString
            DBDataProcedura.Open()

            ' Only the second connection has the transaction, so rollback undoes the UPDATE but
            ' has nothing to undo on the lookup connection.
            DBDataTran = DBDataProcedura.BeginTransaction

            If Not ModificaTestataRecordIntra(DBData, DBDataProcedura, DBDataTran, _
                                              Chiave, CodNaturaTransazione, CodCondConsegna, CodModoTrasporto, _
                                              CodiceServizio, ModErogazione, ModIncasso, _
                                              AnnoRifRett, MeseRifRett, ProtocolloRifRett, CodSezDogana, Fornitore, NazProvenienza, _
                                              ProvinciaOrigine) Then Throw New Exception("er_ModificaTestataRecordIntra_" & Chiave)

            DBDataTran.Commit()
            DBDataProcedura.Close()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBDataProcedura.State <> ConnectionState.Closed Then
                DBDataProcedura.Close()
            End If
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the editable fields of header Chiave and stamps the user, program and time. For
    ''' purchase or received-service extractions it also refreshes the supplier identity and origin
    ''' from the registry. Returns False when the header, extraction, supplier or a nation cannot be
    ''' found, or when no row is updated.
    ''' </summary>
    Public Function ModificaTestataRecordIntra(ByRef DBdataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                               ByVal Chiave As Integer, _
                                               ByVal CodNaturaTransazione As String, ByVal CodCondConsegna As String, ByVal CodModoTrasporto As String, _
                                               ByVal CodiceServizio As Integer, ByVal ModErogazione As String, _
                                               ByVal ModIncasso As String, _
                                               ByVal AnnoRifRett As Integer, ByVal MeseRifRett As Integer, _
                                               ByVal ProtocolloRifRett As String, ByVal CodSezDogana As String, _
                                               ByVal Fornitore As String, ByVal NazProvenienza As String, ByVal ProvinciaOrigine As String) As Boolean
        Try
            Dim FunzioniElementi As New FunzioniElementi(Login)

            ' The header is read on the transactional connection so that a row inserted earlier in
            ' the same transaction is found.
            Dim myTestataIntra As TestataRecordIntra = RecuperaTestataIntra(DBdata, DBdataTran, Chiave)
            ' A non-positive key is treated as a missing header.
            If myTestataIntra.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataIntra_" & Chiave)

            ' The extraction is read on the lookup connection. Its TipoEstrazione decides whether
            ' the supplier columns are rewritten below.
            Dim myEstrazioneIntra As EstrazioneIntra = RecuperaEstrazioneIntra(DBdataRead, myTestataIntra.KEstrazione)
            If myEstrazioneIntra.Chiave <= 0 Then Throw New Exception("er_RecuperaEstrazioneIntra_" & myTestataIntra.KEstrazione)

            Dim SQLQuery As String = "UPDATE dt_intra_doc_head"
            SQLQuery += " SET PWUTENTE=?,"
            SQLQuery += " PWDATA=CURRENT_TIMESTAMP,"
            SQLQuery += " PWPROGRAMMA=?,"
            SQLQuery += " NATURATRANSAZIONE='" & Utility.ValidateString(CodNaturaTransazione, MatchType.AlphaNumeric) & "',"
            SQLQuery += " CONDIZIONECONSEGNA='" & Utility.ValidateString(CodCondConsegna, MatchType.AlphaNumeric) & "',"
            SQLQuery += " MODOTRASPORTO='" & Utility.ValidateString(CodModoTrasporto, MatchType.AlphaNumeric) & "',"
            SQLQuery += " CODSERVIZIO=" & CodiceServizio & ","
            SQLQuery += " MODEROGAZ='" & Utility.ValidateString(ModErogazione, MatchType.AlphaNumeric) & "',"
            SQLQuery += " MODINCASSO='" & Utility.ValidateString(ModIncasso, MatchType.AlphaNumeric) & "',"
            SQLQuery += " ANNORIFRETT=" & AnnoRifRett & ","
            SQLQuery += " MESERIFRETT=" & MeseRifRett & ","
            SQLQuery += " PROTOCOLLORETT='" & Utility.ValidateString(ProtocolloRifRett, MatchType.AlphaNumeric) & "',"
            SQLQuery += " CODSEZDOGANARETT='" & Utility.ValidateString(CodSezDogana, MatchType.AlphaNumeric) & "',"
            ' For other extraction types, ELEMENTO, RAGIONESOCIALE, PARTITAIVA, both ISO codes and
            ' PROVINCIAORIGINE keep their stored values, and Fornitore, NazProvenienza and
            ' ProvinciaOrigine are ignored.
            If myEstrazioneIntra.TipoEstrazione = TipoEstrazioneIntra.Acquisti OrElse myEstrazioneIntra.TipoEstrazione = TipoEstrazioneIntra.ServiziRicevuti Then
                Dim myAnagraficaElemento As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBdataRead, Trim(Fornitore), FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                ' A blank code returned by the registry lookup is treated as "supplier not found".
                If Trim(myAnagraficaElemento.Codice) = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Trim(Fornitore))
                ' The supplier's own nation supplies CODISONAZELE, while NazProvenienza supplies
                ' CODISOELEORIGINE; the two can differ.
                Dim myNazioneElemento As FunzioniAnagrafiche.Nazione = FunzioniAnagrafiche.RecuperaNazione(DBdataRead, myAnagraficaElemento.Nazione)
                If myNazioneElemento.Codice <= 0 Then Throw New Exception("er_RecuperaNazione_" & myAnagraficaElemento.Nazione)
                ' CInt throws on a non-numeric NazProvenienza, and the catch turns that into
                ' False.
                Dim myNazione As FunzioniAnagrafiche.Nazione = FunzioniAnagrafiche.RecuperaNazione(DBdataRead, CInt(NazProvenienza))
                If myNazione.Codice <= 0 Then Throw New Exception("er_RecuperaNazione_" & NazProvenienza)
                SQLQuery += " ELEMENTO='" & Utility.ValidateString(Trim(myAnagraficaElemento.Codice), MatchType.AlphaNumeric) & "',"
                SQLQuery += " RAGIONESOCIALE='" & Utility.ValidateString(Trim(myAnagraficaElemento.RagioneSociale), MatchType.AlphaNumeric) & "',"
                SQLQuery += " PARTITAIVA='" & Utility.ValidateString(Trim(myAnagraficaElemento.PartitaIVA), MatchType.AlphaNumeric) & "',"
                SQLQuery += " CODISONAZELE='" & Utility.ValidateString(Trim(myNazioneElemento.ISO3166), MatchType.AlphaNumeric) & "',"
                SQLQuery += " CODISOELEORIGINE='" & Utility.ValidateString(Trim(myNazione.ISO3166), MatchType.AlphaNumeric) & "',"
                SQLQuery += " PROVINCIAORIGINE='" & Utility.ValidateString(Trim(ProvinciaOrigine), MatchType.AlphaNumeric) & "',"
            End If
            ' Every SET fragment ends with a comma, so the last one is removed before WHERE is
            ' appended. Trimming first keeps trailing spaces from hiding it.
            If Trim(SQLQuery).EndsWith(",") Then SQLQuery = Trim(SQLQuery).TrimEnd(","c)
            SQLQuery += " WHERE CHIAVE=" & Chiave

            Dim DBCmd As OdbcCommand = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            DBCmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            DBCmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' Zero affected rows means no header with this key exists, and that is reported as a
            ' failure.
            If DBCmd.ExecuteNonQuery() <= 0 Then Throw New Exception("er_ModificaTestataRecordIntra_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone delete inside its own transaction. The rollback runs before logging, so a logging
    ''' failure cannot leave the transaction open.
    ''' </summary>
    Public Function EliminaTestataRecordIntra(ByVal Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not EliminaTestataRecordIntra(DBData, DBDataTran, Chiave) Then Throw New Exception("er_EliminaTestataRecordIntra_" & Chiave)

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, "PWNET")
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes only from the header table, through Utility.DeleteRecord on the caller's
    ''' transaction. Only a negative result counts as failure, so a zero result is accepted.
    ''' </summary>
    Public Function EliminaTestataRecordIntra(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim StringheWhere As New System.Collections.Specialized.StringCollection
            ' The condition is passed as a string fragment. The integer key contributes only
            ' digits and a sign.
            StringheWhere.Add("CHIAVE=" & Chiave)

            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_intra_doc_head", StringheWhere, True) < 0 Then Throw New Exception("er_DeleteRecord")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps the row the enumerator currently points to into a RigaRecordIntra, using columns of the
    ''' line records: CHIAVE, KTESTATA, quantities, weights and amounts. Current is an Object, so
    ''' the column reads and assignments are late-bound. A missing column or an unconvertible value
    ''' such as DBNull throws, and the method then returns Nothing.
    ''' </summary>
    Public Function RiempiStrutturaRigaRecordIntra(ByVal RigheDati As IEnumerator) As RigaRecordIntra
        Try
            Dim TestataRettifica As New RigaRecordIntra
            TestataRettifica.Chiave = RigheDati.Current("CHIAVE")
            TestataRettifica.KTestataIntra = RigheDati.Current("KTESTATA")
            TestataRettifica.CodiceTariffa = RigheDati.Current("CODICETARIFFA")
            TestataRettifica.IsoOrigineMerce = RigheDati.Current("ISOORIGINEMERCE")
            TestataRettifica.Qta = RigheDati.Current("QTA")
            TestataRettifica.PesoNetto = RigheDati.Current("PESONETTO")
            TestataRettifica.PesoLordo = RigheDati.Current("PESOLORDO")
            TestataRettifica.ValoreStat = RigheDati.Current("VALORESTAT")
            TestataRettifica.VaTot = RigheDati.Current("VATOT")
            TestataRettifica.VaTotVa = RigheDati.Current("VATOTVA")
            TestataRettifica.IsServizi = RigheDati.Current("ISSERVIZI")
            TestataRettifica.SegnoOperazioneRett = RigheDati.Current("SEGNORETT")
            TestataRettifica.PwInUser = RigheDati.Current("PWINUSER")
            TestataRettifica.PwInDate = RigheDati.Current("PWINDATE")

            Return TestataRettifica
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


End Class
