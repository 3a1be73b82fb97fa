' Reads, inserts, updates and deletes rows of the dt_coge_lg_save journal table over ODBC. Most
' operations come in pairs. A public wrapper opens its own connection from Login.DBAziendaString,
' starts a transaction and calls the overload that takes a connection and transaction. It commits
' only when that overload reports success and rolls back otherwise. The inner overload builds the
' SQL and runs it inside the caller's transaction, turning any exception into a logged failure
' value (-1, False or Nothing), so a caller already holding a transaction can chain several inner
' overloads and commit or roll them back together. Rows of one registration share KREGTESTATA, and
' the header row is the one with TIPORIGA "T".
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Partial Public Class FunzioniContabilita

#Region "Funzioni classe"
    ''' <summary>
    ''' Returns the rows whose KREGTESTATA equals KRegCont, in NUMREG then NUMRREG order, each
    ''' mapped through RiempiStrutturaRecordGiornaleSave. Rows must have a DITTA that is null, blank
    ''' or the current company, and a null or empty STATO. An optional comma-separated TipoRiga
    ''' narrows the result to those row types. When no row matches, the result is an empty list; on
    ''' any exception it is Nothing.
    ''' </summary>
    Public Function RecuperaListaRecordDaKRegistrazioneSave(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KRegCont As Integer, Optional ByVal TipoRiga As String = "") As ArrayList
        Try
            Dim ListRecord As New ArrayList
            Dim SQL As String = "SELECT * FROM dt_coge_lg_save WHERE  "
            ' The DITTA placeholder is the first ? in the statement, and ODBC binds parameters by
            ' position, so its parameter must be added before the TIPORIGA ones.
            SQL &= " (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            SQL &= " AND KREGTESTATA=" & KRegCont
            Dim ElencoTipiRiga As String() = New String() {}
            ' Example: TipoRiga "T,R" splits into {"T","R"}, giving "TIPORIGA IN (?,?)" and two
            ' bound values. The pieces are not trimmed, so "T, R" binds " R" as the second value.
            ' An empty or Nothing TipoRiga leaves the array empty, so no IN clause and no extra
            ' parameters are produced.
            If If(TipoRiga, "").Trim <> "" Then
                ElencoTipiRiga = If(TipoRiga, "").Trim.Split(","c)
                SQL &= " AND TIPORIGA IN (?"
                ' The loop starts at 1 because the opening "(?" already provides the placeholder
                ' for the first element.
                For i As Integer = 1 To ElencoTipiRiga.Length - 1
                    SQL &= ",?"
                Next
                SQL &= ")"
            End If
            SQL &= " ORDER BY NUMREG,NUMRREG"

            Dim Totale As New System.Data.DataTable
            Dim Com As OdbcCommand = Nothing
            ' DBdataTran may be Nothing for a plain read. When the connection has a pending
            ' transaction, the command has to carry it, so callers inside a transaction must pass
            ' it here.
            If DBdataTran Is Nothing Then
                Com = New OdbcCommand(SQL, DBdata)
            Else
                Com = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            Com.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            For Each Tipo As String In ElencoTipiRiga
                Com.Parameters.AddWithValue("TIPORIGA", Tipo)
            Next
            Dim Dap As New System.Data.Odbc.OdbcDataAdapter(Com)

            ' If the connection is closed, the data adapter opens it for the fill and closes it
            ' again. If it is already open, it is left open.
            Dap.Fill(Totale)

            For Each MyRow As DataRow In Totale.Rows
                ListRecord.Add(RiempiStrutturaRecordGiornaleSave(MyRow))
            Next
            Return ListRecord
        Catch ex As Exception
            ' Failures are logged under the current user and reported only as a Nothing result,
            ' never as an exception.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that inserts one journal row in its own connection and transaction. It returns the
    ''' new CHIAVE, or -1 after a rollback.
    ''' </summary>
    Public Function InserisciRecordGiornaleSave(ByVal SegnoRecord As SegnoRecord, ByVal MovProvv As Boolean, ByVal NumRegistrazione As Integer, ByVal NumRigaReg As Integer, ByVal CausCont As String, ByVal TipoRiga As String, ByVal DescRiga As String,
                             ByVal Valuta As String, ByVal ImportoMov As Decimal, ByVal ImportoMovValAz As Decimal, ByVal Cambio As Decimal, ByVal CodConto As String, ByVal DataDoc As Integer, ByVal NumDoc As String, ByVal DataReg As Integer, ByVal DataCompetenza As Integer,
                             ByVal CodModPag As String, ByVal KFatt As Integer, ByVal NumPrIva As String, ByVal NumSDI As String, ByVal CodIva As String, ByVal CodRegIva As String, ByVal TipoRegIva As String, ByVal ImponibileMov As Decimal, ByVal ImpostaMov As Decimal,
                             ByVal ImponibileMovValAz As Decimal, ByVal ImpostaMovValAz As Decimal, ByVal StatoReg As String, ByVal PercIndetr As Integer, ByVal KregTestata As Integer, ByVal CodContatoreProtocollo As String) As Integer
        '' Se tutto va bene ritorna la chiave del record inserito, altrimenti -1
        Dim objConnection As New OdbcConnection
        Dim objTransaction As OdbcTransaction = Nothing

        Try
            objConnection.ConnectionString = Login.DBAziendaString
            objConnection.Open()
            objTransaction = objConnection.BeginTransaction

            Dim retVal As Integer = InserisciRecordGiornaleSave(objConnection, objTransaction, SegnoRecord, MovProvv, NumRegistrazione, NumRigaReg, CausCont, TipoRiga, DescRiga,
                             Valuta, ImportoMov, ImportoMovValAz, Cambio, CodConto, DataDoc, NumDoc, DataReg, DataCompetenza, CodModPag,
                             KFatt, NumPrIva, NumSDI, CodIva, CodRegIva, TipoRegIva, ImponibileMov, ImpostaMov, ImponibileMovValAz, ImpostaMovValAz, StatoReg, PercIndetr, KregTestata, CodContatoreProtocollo)
            ' The inner overload returns -1 on an exception and 0 when it cannot read back a key.
            ' Both values count as failure here, so the insert is rolled back rather than
            ' committed.
            If retVal <= 0 Then Throw New Exception("er_InserisciRecordGiornaleSave")

            objTransaction.Commit()
            objConnection.Close()
            Return retVal
        Catch ex As Exception
            ' The transaction is still Nothing if opening the connection failed, so rollback is
            ' attempted only once it exists.
            If objTransaction IsNot Nothing Then objTransaction.Rollback()
            Utility.LogRecord(ex, "PWNET")
            Return -1
        Finally
            ' Runs on every path. After the explicit close on success, the state is already Closed
            ' and nothing more happens.
            If objConnection.State <> ConnectionState.Closed Then objConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds one INSERT that takes most values as literals and four as bound parameters. It runs
    ''' the statement inside the given transaction, then reads back the key as the highest CHIAVE
    ''' written with this session's USERINUSE. The license check comes first, so an invalid license
    ''' returns -1 with nothing written.
    ''' </summary>
    Public Function InserisciRecordGiornaleSave(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SegnoRecord As SegnoRecord, ByVal MovProvv As Boolean, ByVal NumRegistrazione As Integer, ByVal NumRigaReg As Integer, ByVal CausCont As String, ByVal TipoRiga As String, ByVal DescRiga As String,
                             ByVal Valuta As String, ByVal ImportoMov As Decimal, ByVal ImportoMovValAz As Decimal, ByVal Cambio As Decimal, ByVal CodConto As String, ByVal DataDoc As Integer, ByVal NumDoc As String, ByVal DataReg As Integer, ByVal DataCompetenza As Integer,
                             ByVal CodModPag As String, ByVal KFatt As Integer, ByVal NumPrIva As String, ByVal NumSDI As String, ByVal CodIva As String, ByVal CodRegIva As String, ByVal TipoRegIva As String, ByVal ImponibileMov As Decimal, ByVal ImpostaMov As Decimal,
                             ByVal ImponibileMovValAz As Decimal, ByVal ImpostaMovValAz As Decimal, ByVal StatoReg As String, ByVal PercIndetr As Integer, ByVal KregTestata As Integer, ByVal CodContatoreProtocollo As String) As Integer
        '' Se tutto va bene ritorna la chiave del record inserito, altrimenti -1
        Try
            If Not Login.validLicense Then
                Throw New Exception("er_validLicense")
            End If

            Dim SQL As String = ""
            Dim MyOdbcComm As OdbcCommand = Nothing

            ' The column list and the VALUES list must stay in the same order. The four ?
            ' placeholders appear as USERINUSE, PWUTENTE, PWPROGRAMMA and STATOREG, and the
            ' parameters below are added in exactly that order. Any new ? must be added to
            ' Parameters at its matching position.
            SQL = "INSERT INTO  dt_coge_lg_save (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,SEGNORECORD,MOVPROVVI,NUMREG,NUMRREG,CAUSCONT,TIPORIGA,DESCRIGA,"
            SQL &= "VALUTA,IMPORTOMOV,IMPORTOMOVVALAZ,CAMBIO,CODCONTO,DATADOC,"
            SQL &= "NUMDOC,ANNOGIORNALE,ANNOCOGE,DATAREGISTRAZIONE,DATACOMPETENZA,MODALITAPAGAMENTO,KFATT,NUMPRIVA,NUMSDI,CODICEIVA,CODREGIVA,TIPOREGISTRO,"
            SQL &= "IMPONIBILEMOV,IMPOSTAMOV,IMPONIBILEMOVVALAZ,IMPOSTAMOVVALAZ,STATOREG,PERCINDETR,KREGTESTATA,PWINUSER,PWINDATE,NUMRIGAGIORNALEIVA,CODICECONTNUMPROTO)  "
            ' New rows start with INUSE 0 and an empty PRGINUSE. USERINUSE receives the session
            ' id, which the key read-back below relies on.
            SQL &= " VALUES(0,?,'',"                                        ''INUSE,USERINUSE,PRGINUSE
            SQL &= "CURRENT_TIMESTAMP,?,?,"    ''PWDATA,PWUTENTE,PWPROGRAMMA
            SQL &= "'" & Utility.ValidateString(Login.Azienda, MatchType.NoSymbol) & "','',"    ''DITTA,STATO
            ' The key is computed inside the statement as the current maximum plus one. With a
            ' highest CHIAVE of 41 the row gets 42, and on an empty table MAX is NULL, so COALESCE
            ' yields 1.
            SQL &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_coge_lg_save AS NEWK),"               ''CHIAVE da generare automaticamente
            ' The sign is stored as the underlying integer value of the SegnoRecord enum.
            SQL &= CInt(SegnoRecord) & ","                                               ''SEGNORECORD
            SQL &= Utility.Convert_BooleanToInt(MovProvv) & ","                                     ''MOVPROVVI
            SQL &= NumRegistrazione & ","                                                                     ''NUMREG
            SQL &= NumRigaReg & ","                                                                     ''NUMRREG
            SQL &= "'" & Utility.ValidateString(CausCont, MatchType.NoSymbol) & "',"                ''CAUSCONT
            SQL &= "'" & Utility.ValidateString(TipoRiga, MatchType.NoSymbol) & "',"                ''TIPORIGA
            SQL &= "'" & Utility.ValidateString(DescRiga, MatchType.NoSymbol) & "',"                ''DESCRIGA
            SQL &= "'" & Utility.ValidateString(Valuta, MatchType.NoSymbol) & "',"                  ''VALUTA
            ' Decimal.ToString follows the current culture, so a comma decimal separator is turned
            ' into a dot to form a valid SQL numeric literal. Math.Round uses banker's rounding by
            ' default, so 12.345 becomes 12.34 and 12.355 becomes 12.36.
            SQL &= Math.Round(ImportoMov, 2).ToString.Replace(",", ".") & ","                   ''IMPORTOMOV
            SQL &= Math.Round(ImportoMovValAz, 2).ToString.Replace(",", ".") & ","             ''IMPORTOMOVVALAZ
            ' The exchange rate keeps six decimals, while the amounts keep two.
            SQL &= Math.Round(Cambio, 6).ToString.Replace(",", ".") & ","                     ''CAMBIO
            SQL &= "'" & Utility.ValidateString(CodConto, MatchType.NoSymbol) & "',"                ''CODCONTO
            SQL &= DataDoc & ","                                               ''DATADOC
            SQL &= "'" & Utility.ValidateString(NumDoc, MatchType.NoSymbol) & "',"                  ''NUMDOC
            ' When DataReg passes Utility.IsDate, the year column takes the first four characters
            ' of its integer text, which is the year for a yyyyMMdd-shaped value. Otherwise it
            ' stores 0. ANNOCOGE is derived from DataCompetenza in the same way on the next line.
            If Utility.IsDate(DataReg) Then SQL &= DataReg.ToString.Substring(0, 4) & "," Else SQL &= "0,"                                      ''ANNOGIORNALE
            If Utility.IsDate(DataCompetenza) Then SQL &= DataCompetenza.ToString.Substring(0, 4) & "," Else SQL &= "0,"                            ''ANNOCOGE
            ' The raw integers are stored even when IsDate rejected them and the year columns were
            ' set to 0.
            SQL &= DataReg & ","                                               ''DATAREGISTRAZIONE
            SQL &= DataCompetenza & ","                                           ''DATACOMPETENZA
            SQL &= "'" & Utility.ValidateString(CodModPag, MatchType.NoSymbol) & "',"                ''MODALITAPAGAMENTO
            SQL &= KFatt & ","                                                  ''KFATT
            SQL &= "'" & Utility.ValidateString(NumPrIva, MatchType.NoSymbol) & "',"                ''NUMPRIVA
            SQL &= "'" & Utility.ValidateString(NumSDI, MatchType.NoSymbol) & "',"            ''NUMSDI
            SQL &= "'" & Utility.ValidateString(CodIva, MatchType.NoSymbol) & "',"            ''CODICEIVA
            SQL &= "'" & Utility.ValidateString(CodRegIva, MatchType.NoSymbol) & "',"              ''CODREGIVA
            SQL &= "'" & Utility.ValidateString(TipoRegIva, MatchType.NoSymbol) & "',"                ''TIPOREGISTRO
            SQL &= Math.Round(ImponibileMov, 2).ToString.Replace(",", ".") & ","               ''IMPONIBILEMOV
            SQL &= Math.Round(ImpostaMov, 2).ToString.Replace(",", ".") & ","                 ''IMPOSTAMOV
            SQL &= Math.Round(ImponibileMovValAz, 2).ToString.Replace(",", ".") & ","         ''IMPONIBILEMOVVALAZ
            SQL &= Math.Round(ImpostaMovValAz, 2).ToString.Replace(",", ".") & ","             ''IMPOSTAMOVVALAZ
            ' STATOREG is bound rather than concatenated, and a Nothing StatoReg is bound as an
            ' empty string.
            SQL &= "?,"                                                               ''STATOREG
            SQL &= PercIndetr & "," & KregTestata & ","                                                                       ''PERCINDETR & KREGTESTATA
            SQL &= "'" & Utility.ValidateString(Login.Utente, MatchType.NoSymbol) & "',"            ''PWINUSER
            ' PWINDATE comes from the local machine clock as a yyyyMMdd integer, while PWDATA uses
            ' the database's CURRENT_TIMESTAMP. The two audit values can therefore differ.
            SQL &= System.DateTime.Now.ToString("yyyyMMdd") & ","                                   ''PWINDATE
            ' NUMRIGAGIORNALEIVA always starts at 0 on insert.
            SQL &= "0,"                                   ''NUMRIGAGIORNALEIVA
            SQL &= "'" & Utility.ValidateString(CodContatoreProtocollo, MatchType.NoSymbol) & "')"      ''CODICECONTNUMPROTO


            MyOdbcComm = New OdbcCommand(SQL, DBdata, DBdataTran)
            MyOdbcComm.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
            MyOdbcComm.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            MyOdbcComm.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            MyOdbcComm.Parameters.AddWithValue("STATOREG", If(StatoReg, ""))
            ' Exactly one affected row is required; any other count is treated as failure.
            If MyOdbcComm.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciRecordGiornaleSave")
            End If
            Dim Chiave As Integer = 0
            ' Read on the same connection and transaction, so the uncommitted row is visible. Keys
            ' grow with each insert, so the highest key carrying this session id is the row just
            ' written.
            SQL = "SELECT MAX(CHIAVE) FROM dt_coge_lg_save WHERE USERINUSE=?"
            MyOdbcComm = New OdbcCommand(SQL, DBdata, DBdataTran)
            MyOdbcComm.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
            ' Appending "" turns a Nothing or DBNull scalar into an empty string. In that case
            ' Chiave stays 0, which the wrapper treats as failure.
            Dim ReadScalar As String = MyOdbcComm.ExecuteScalar() & ""
            If ReadScalar <> "" Then Chiave = Integer.Parse(ReadScalar)
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that updates one row in its own transaction. It returns True only after a commit,
    ''' and False after logging and rollback.
    ''' </summary>
    Public Function ModificaRecordTestataSave(ByVal Kreg As Integer, ByVal SegnoRecord As SegnoRecord, ByVal MovProvv As Boolean, ByVal CausCont As String,
                                        ByVal DescRiga As String,
                                        ByVal Valuta As String, ByVal ImportoMov As Decimal, ByVal ImportoMovValAz As Decimal, ByVal Cambio As Decimal, ByVal CodConto As String, ByVal DataDoc As Integer, ByVal NumDoc As String, ByVal DataReg As Integer, ByVal DataCompetenza As Integer,
                                        ByVal CodModPag As String, ByVal KFatt As Integer, ByVal NumPrIva As String, ByVal NumSDI As String, ByVal CodIva As String, ByVal CodRegIva As String, ByVal TipoRegIva As String, ByVal ImponibileMov As Decimal, ByVal ImpostaMov As Decimal,
                                        ByVal ImponibileMovValAz As Decimal, ByVal ImpostaMovValAz As Decimal, ByVal StatoReg As String, ByVal PercIndetr As Integer) As Boolean
        Dim objConnection As New OdbcConnection
        Dim objTransaction As OdbcTransaction = Nothing

        Try
            objConnection.ConnectionString = Login.DBAziendaString
            objConnection.Open()
            objTransaction = objConnection.BeginTransaction

            If Not ModificaRecordTestataSave(objConnection, objTransaction, Kreg, SegnoRecord, MovProvv, CausCont, DescRiga,
                             Valuta, ImportoMov, ImportoMovValAz, Cambio, CodConto, DataDoc, NumDoc, DataReg, DataCompetenza, CodModPag,
                             KFatt, NumPrIva, NumSDI, CodIva, CodRegIva, TipoRegIva, ImponibileMov, ImpostaMov, ImponibileMovValAz, ImpostaMovValAz, StatoReg, PercIndetr) Then Throw New Exception("er_ModificaRecordTestata_" & Kreg)

            objTransaction.Commit()
            objConnection.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If objTransaction IsNot Nothing Then objTransaction.Rollback()
            Return False
        Finally
            If objConnection.State <> ConnectionState.Closed Then objConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites almost every data column of the row whose CHIAVE equals Kreg, plus the audit
    ''' fields. NUMREG, NUMRREG, TIPORIGA, KREGTESTATA, DITTA, STATO, PWINUSER, PWINDATE,
    ''' NUMRIGAGIORNALEIVA and CODICECONTNUMPROTO are left unchanged.
    ''' </summary>
    Public Function ModificaRecordTestataSave(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Kreg As Integer, ByVal SegnoRecord As SegnoRecord, ByVal MovProvv As Boolean, ByVal CausCont As String,
                                        ByVal DescRiga As String,
                                        ByVal Valuta As String, ByVal ImportoMov As Decimal, ByVal ImportoMovValAz As Decimal, ByVal Cambio As Decimal, ByVal CodConto As String, ByVal DataDoc As Integer, ByVal NumDoc As String, ByVal DataReg As Integer, ByVal DataCompetenza As Integer,
                                        ByVal CodModPag As String, ByVal KFatt As Integer, ByVal NumPrIva As String, ByVal NumSDI As String, ByVal CodIva As String, ByVal CodRegIva As String, ByVal TipoRegIva As String, ByVal ImponibileMov As Decimal, ByVal ImpostaMov As Decimal,
                                        ByVal ImponibileMovValAz As Decimal, ByVal ImpostaMovValAz As Decimal, ByVal StatoReg As String, ByVal PercIndetr As Integer) As Boolean

        Try
            Dim SQL As String

            SQL = "UPDATE dt_coge_lg_save"
            ' The three ? placeholders are PWUTENTE, PWPROGRAMMA then STATOREG, and must be bound
            ' in that order below.
            SQL &= " SET PWUTENTE=?,"
            SQL &= " PWDATA=CURRENT_TIMESTAMP,"
            SQL &= " PWPROGRAMMA=?,"
            ' Sign and provisional flag are written as integers, matching the encoding used by the
            ' insert.
            SQL &= " SEGNORECORD=" & CInt(SegnoRecord) & ","
            SQL &= " MOVPROVVI=" & Utility.Convert_BooleanToInt(MovProvv) & ","
            SQL &= " CAUSCONT='" & Utility.ValidateString(CausCont, MatchType.NoSymbol) & "',"   ''CAUSCONT
            SQL &= " DESCRIGA='" & Utility.ValidateString(DescRiga, MatchType.NoSymbol) & "',"   ''DESCRIGA
            SQL &= " VALUTA='" & Utility.ValidateString(Valuta, MatchType.NoSymbol) & "',"      ''VALUTA
            SQL &= " IMPORTOMOV=" & Math.Round(ImportoMov, 2).ToString.Replace(",", ".") & ","  ''IMPORTOMOV
            SQL &= " IMPORTOMOVVALAZ=" & Math.Round(ImportoMovValAz, 2).ToString.Replace(",", ".") & ","    ''IMPORTOMOVVALAZ
            SQL &= " CAMBIO=" & Math.Round(Cambio, 6).ToString.Replace(",", ".") & ","          ''CAMBIO
            SQL &= " CODCONTO='" & Utility.ValidateString(CodConto, MatchType.NoSymbol) & "',"  ''CODCONTO
            SQL &= " DATADOC=" & DataDoc & ","                                   ''DATADOC
            SQL &= " NUMDOC='" & Utility.ValidateString(NumDoc, MatchType.NoSymbol) & "',"      ''NUMDOC
            ' Unlike the insert, an invalid date omits the year clause, so the stored ANNOGIORNALE
            ' or ANNOCOGE keeps its previous value instead of becoming 0.
            If Utility.IsDate(DataReg) Then SQL &= " ANNOGIORNALE=" & DataReg.ToString.Substring(0, 4) & ","                                      ''ANNOGIORNALE
            If Utility.IsDate(DataCompetenza) Then SQL &= " ANNOCOGE=" & DataCompetenza.ToString.Substring(0, 4) & ","                            ''ANNOCOGE
            SQL &= " DATAREGISTRAZIONE=" & DataReg & ","                           ''DATAREGISTRAZIONE
            SQL &= " DATACOMPETENZA=" & DataCompetenza & ","                         ''DATACOMPETENZA
            SQL &= " MODALITAPAGAMENTO='" & Utility.ValidateString(CodModPag, MatchType.NoSymbol) & "'," ''MODALITAPAGAMENTO
            SQL &= " KFATT=" & KFatt & ","                                       ''KFATT
            SQL &= " NUMPRIVA='" & Utility.ValidateString(NumPrIva, MatchType.NoSymbol) & "',"  ''NUMPRIVA
            SQL &= " NUMSDI='" & Utility.ValidateString(NumSDI, MatchType.NoSymbol) & "',"  ''NUMSDI
            SQL &= " CODICEIVA='" & Utility.ValidateString(CodIva, MatchType.NoSymbol) & "',"               ''CODICEIVA
            SQL &= " CODREGIVA='" & Utility.ValidateString(CodRegIva, MatchType.NoSymbol) & "',"               ''CODREGIVA
            SQL &= " TIPOREGISTRO='" & Utility.ValidateString(TipoRegIva, MatchType.NoSymbol) & "',"               ''TIPOREGISTRO
            SQL &= " IMPONIBILEMOV=" & Math.Round(ImponibileMov, 2).ToString.Replace(",", ".") & ","               ''IMPONIBILEMOV
            SQL &= " IMPOSTAMOV=" & Math.Round(ImpostaMov, 2).ToString.Replace(",", ".") & ","                 ''IMPOSTAMOV
            SQL &= " IMPONIBILEMOVVALAZ=" & Math.Round(ImponibileMovValAz, 2).ToString.Replace(",", ".") & ","         ''IMPONIBILEMOVVALAZ
            SQL &= " IMPOSTAMOVVALAZ=" & Math.Round(ImpostaMovValAz, 2).ToString.Replace(",", ".") & ","             ''IMPOSTAMOVVALAZ
            SQL &= " PERCINDETR=" & PercIndetr & ","
            SQL &= " STATOREG=?"                                                    ''STATOREG
            SQL &= " WHERE CHIAVE=" & Kreg

            Dim MyComm As New OdbcCommand(SQL, DBdata, DBdataTran)
            MyComm.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            MyComm.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            MyComm.Parameters.AddWithValue("STATOREG", If(StatoReg, ""))
            ' Zero affected rows, meaning no row has CHIAVE equal to Kreg, is treated as a
            ' failure, which makes the wrapper roll back.
            If MyComm.ExecuteNonQuery <= 0 Then
                Throw New Exception("er_ModificaRecordTestataSave")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that changes the description of a whole registration in its own transaction and
    ''' returns whether it committed.
    ''' </summary>
    Public Function ModificaNotaRegistrazioneSave(ByVal Kreg As Integer, ByVal DescRiga As String) As Boolean
        Dim objConnection As New OdbcConnection
        Dim objTransaction As OdbcTransaction = Nothing

        Try
            objConnection.ConnectionString = Login.DBAziendaString
            objConnection.Open()
            objTransaction = objConnection.BeginTransaction

            If Not ModificaNotaRegistrazioneSave(objConnection, objTransaction, Kreg, DescRiga) Then Throw New Exception("er_ModificaNotaRegistrazioneSave_" & Kreg)

            objTransaction.Commit()
            objConnection.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If objTransaction IsNot Nothing Then objTransaction.Rollback()
            Return False
        Finally
            If objConnection.State <> ConnectionState.Closed Then objConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Unlike the other updates, this one matches on KREGTESTATA. It therefore rewrites DESCRIGA
    ''' and the audit fields on every row of the registration, with no DITTA or STATO filter.
    ''' </summary>
    Public Function ModificaNotaRegistrazioneSave(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Kreg As Integer, ByVal DescRiga As String) As Boolean

        Try
            Dim SQL As String

            SQL = "UPDATE dt_coge_lg_save"
            SQL &= " SET PWUTENTE=?,"
            SQL &= " PWDATA=CURRENT_TIMESTAMP,"
            SQL &= " PWPROGRAMMA=?,"
            SQL &= " DESCRIGA='" & Utility.ValidateString(DescRiga, MatchType.NoSymbol) & "'"
            SQL &= " WHERE KREGTESTATA=" & Kreg

            Dim MyComm As New OdbcCommand(SQL, DBdata, DBdataTran)
            MyComm.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            MyComm.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' The call fails if no row carries this KREGTESTATA.
            If MyComm.ExecuteNonQuery <= 0 Then
                Throw New Exception("er_ModificaNotaRegistrazioneSave")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that changes only the two amounts of one row in its own transaction and returns
    ''' whether it committed.
    ''' </summary>
    Public Function ModificaRecordSave(ByVal Kreg As Integer, ByVal ImportoMov As Decimal, ByVal ImportoMovValAz As Decimal) As Boolean
        Dim objConnection As New OdbcConnection
        Dim objTransaction As OdbcTransaction = Nothing

        Try
            objConnection.ConnectionString = Login.DBAziendaString
            objConnection.Open()
            objTransaction = objConnection.BeginTransaction

            If Not ModificaRecordSave(objConnection, objTransaction, Kreg, ImportoMov, ImportoMovValAz) Then Throw New Exception("er_ModificaRecordSave_" & Kreg)

            objTransaction.Commit()
            objConnection.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If objTransaction IsNot Nothing Then objTransaction.Rollback()
            Return False
        Finally
            If objConnection.State <> ConnectionState.Closed Then objConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates IMPORTOMOV and IMPORTOMOVVALAZ of the single row whose CHIAVE equals Kreg, together
    ''' with the user, program and timestamp audit columns. It uses the same rounding and
    ''' decimal-separator handling as the insert.
    ''' </summary>
    Public Function ModificaRecordSave(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Kreg As Integer, ByVal ImportoMov As Decimal, ByVal ImportoMovValAz As Decimal) As Boolean

        Try
            Dim SQL As String

            SQL = "UPDATE dt_coge_lg_save"
            SQL &= " SET PWUTENTE=?,"
            SQL &= " PWDATA=CURRENT_TIMESTAMP,"
            SQL &= " PWPROGRAMMA=?,"
            SQL &= " IMPORTOMOV=" & Math.Round(ImportoMov, 2).ToString.Replace(",", ".") & ","  ''IMPORTOMOV
            SQL &= " IMPORTOMOVVALAZ=" & Math.Round(ImportoMovValAz, 2).ToString.Replace(",", ".")  ''IMPORTOMOVVALAZ
            SQL &= " WHERE CHIAVE=" & Kreg
            Dim MyComm As New OdbcCommand(SQL, DBdata, DBdataTran)
            MyComm.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            MyComm.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' No matching row counts as a failure, just as in the other single-row updates.
            If MyComm.ExecuteNonQuery <= 0 Then
                Throw New Exception("er_ModificaRecordSave")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that deletes a registration. It uses two connections: a second one without a
    ''' transaction is passed for reading the accounting cause, while the deletions run on the
    ''' transactional one. Both connections are closed in the Finally block.
    ''' </summary>
    Public Function EliminaRegistrazioneSave(ByVal KRegCont As Integer, ByVal EliminaCoAn As Boolean, ByVal EliminaTestata As Boolean) As Boolean
        Dim objConnectionRead As New OdbcConnection
        Dim objConnection As New OdbcConnection
        Dim objTransaction As OdbcTransaction = Nothing

        Try
            objConnectionRead.ConnectionString = Login.DBAziendaString
            objConnectionRead.Open()
            objConnection.ConnectionString = Login.DBAziendaString
            objConnection.Open()
            objTransaction = objConnection.BeginTransaction

            If Not EliminaRegistrazioneSave(objConnectionRead, objConnection, objTransaction, KRegCont, EliminaCoAn, EliminaTestata) Then Throw New Exception("er_EliminaRegistrazioneSave_" & KRegCont)

            objTransaction.Commit()
            objConnection.Close()
            objConnectionRead.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If objTransaction IsNot Nothing Then objTransaction.Rollback()
            Return False
        Finally
            If objConnection.State <> ConnectionState.Closed Then objConnection.Close()
            If objConnectionRead.State <> ConnectionState.Closed Then objConnectionRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads the record for KRegCont and its accounting cause, failing if either is missing. When
    ''' requested and the cause type qualifies, it deletes the registration's CoAn rows. It then
    ''' deletes the journal rows returned for KREGTESTATA = KRegCont. Every step either succeeds or
    ''' makes the method return False, so the calling wrapper rolls back all the deletions together.
    ''' </summary>
    Public Function EliminaRegistrazioneSave(ByRef DBdataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KRegCont As Integer, ByVal EliminaCoAn As Boolean, ByVal EliminaTestata As Boolean) As Boolean
        Try
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)

            ' The record must exist with a positive Chiave before anything is deleted. Its
            ' CausCont selects the cause read next.
            Dim MyRecord As RecordGiornaleSave = RecuperaRecordGiornaleSave(DBdata, DBdataTran, KRegCont)
            If MyRecord.Chiave <= 0 Then Throw New Exception("er_RecuperaRecordGiornaleSave_" & KRegCont)
            ' The cause is read through DBdataRead, outside the deleting transaction.
            Dim Causale As PWKernel.FunzioniAnagrafiche.CausaleContabile = FunzioniAnagrafiche.RecuperaCausaleContabile(DBdataRead, If(MyRecord.CausCont, "").Trim)
            If If(Causale.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaCausaleContabile_" & If(MyRecord.CausCont, "").Trim)

            If EliminaCoAn Then
                ' The condition reduces to a cause type of GenericoNoIVA, FattVendita or
                ' FattAcquisto. For example, FattAcquisto makes the first part False and the
                ' second True, so CoAn rows are deleted. Any other type skips this block even when
                ' EliminaCoAn is True.
                If Not (Causale.TipoCausale <> PWKernel.FunzioniAnagrafiche.TipoCausaleContabile.GenericoNoIVA AndAlso Causale.TipoCausale <> PWKernel.FunzioniAnagrafiche.TipoCausaleContabile.FattVendita) OrElse Causale.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleContabile.FattAcquisto Then
                    '' ELIMINO EVENTUALI RIGHE NELLA COANALITICA
                    Dim ListRecord As ArrayList = RecuperaListaRecordCoAnDaKRegistrazioneSave(DBdata, DBdataTran, KRegCont)
                    ' A Nothing or empty CoAn list is skipped. The first CoAn row that fails to
                    ' delete aborts the whole deletion.
                    If ListRecord IsNot Nothing AndAlso ListRecord.Count > 0 Then
                        For Each MyRecordCoAn As RecordGiornaleCoAnSave In ListRecord
                            If Not EliminaRecordCoAnSave(DBdata, DBdataTran, MyRecordCoAn.Chiave) Then Throw New Exception("er_EliminaRecordCoAnSave_" & MyRecordCoAn.Chiave)
                        Next
                    End If
                End If
            End If

            ' Uses the same company and empty-STATO filter as the list query above, so rows
            ' outside that filter are neither listed nor deleted.
            Dim ListRecord1 As ArrayList = RecuperaListaRecordDaKRegistrazioneSave(DBdata, DBdataTran, KRegCont)
            If ListRecord1.Count > 0 Then
                For Each MyRecord1 As RecordGiornaleSave In ListRecord1
                    ' With EliminaTestata False, the row with TIPORIGA "T" is kept and only the
                    ' other rows of the registration are removed.
                    If MyRecord1.TipoRiga = "T" AndAlso Not EliminaTestata Then
                        '' NON FACCIO NULLA SE TESTATA  E NON VI è UNA RICHIESTA DI ELIMINAZIONE DELLA TESTATA
                    Else
                        Dim SQL As String = "DELETE FROM dt_coge_lg_save WHERE CHIAVE=" & MyRecord1.Chiave
                        Dim MyComm As New OdbcCommand(SQL, DBdata, DBdataTran)
                        ' Only a negative count is treated as an error. A row already gone, giving
                        ' 0 affected rows, does not stop the loop, unlike the updates.
                        If MyComm.ExecuteNonQuery < 0 Then Throw New Exception("er_EliminaRegistrazionSave_" & KRegCont)
                    End If
                Next
            End If

            Return True
        Catch ex As Exception
            ' Any failure, including those raised inside the loops, is logged and reported as
            ' False, so the calling wrapper rolls back both the CoAn and the journal deletions.
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

#End Region
End Class
