' Maintains the monthly rows (dt_ratris_rows) of a rateo/risconto header and reads single records
' from dt_intra. Every overload without connection arguments opens a connection from
' Login.DBAziendaString, starts a transaction, delegates to the overload that takes connection and
' transaction, and then commits or rolls back. The inner overloads log exceptions through
' Utility.LogRecord and report failure as False, -1 or Nothing instead of throwing, so callers
' chain them by checking the result and throwing to force a rollback.
' CalcolaScaglioniRigheRateoRisconto spreads a header amount day by day over its competence
' period, inserts one row per calendar month, then corrects the last unposted row so the rounded
' rows add up to the header.
Imports System.Data
Imports System.Data.Odbc
Imports System.Collections
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.IO
Imports System.Web
Imports TelnoVan
Imports System.Globalization
Imports ConvalidateSerialKey
Imports PWPasswordManager
Imports FileManager
Imports Siberix.ReportWriter
Imports VB = Microsoft.VisualBasic

Partial Public Class FunzioniContabilita

#Region " Rateo e risconto "


    ''' <summary>
    ''' Inserisco una riga rateo risconto
    ''' </summary>
    ''' <param name="KRateoRisconto">Chiave rateo risconto</param>
    ''' <param name="DataIniComp">Data inizio competenza</param>
    ''' <param name="DataFineComp">Data fine competenza</param>
    ''' <param name="Importo">Importo</param>
    ''' <param name="ImportoVa">Importo in valuta</param>
    ''' <returns>Chiave riga inserita, -1 in caso di errore</returns>
    Public Function InserisciRigaRateoRisconto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KRateoRisconto As Integer, ByVal DataIniComp As Integer, ByVal DataFineCOmp As Integer, ByVal Importo As Decimal, ByVal ImportoVa As Decimal) As Integer
        Try

            ' The license check runs before any SQL, so an invalid license is logged and reported
            ' as -1 like any other failure.
            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            Dim SQLStr As String = ""
            Dim Comando As OdbcCommand = Nothing

            SQLStr = "INSERT INTO  dt_ratris_rows (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,KRATRIS,NUMSCAGLIONE,DATAINICOMP,DATAFINECOMP,IMPORTO,IMPORTOVA,
                      AVANZCONTABILIZ,KREGCONT,KREGEXTRARILEV )  "
            ' ODBC placeholders are positional, so the three AddWithValue calls below must stay in
            ' this order: USERINUSE gets the session id, then PWUTENTE, then PWPROGRAMMA; the
            ' parameter names are ignored.
            SQLStr = SQLStr & " VALUES(0,?,'',"
            SQLStr = SQLStr & "CURRENT_TIMESTAMP,?,?,"
            SQLStr = SQLStr & "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "','',"
            ' CHIAVE is computed inside the INSERT as the table maximum plus one, or 1 when the
            ' table is empty.
            SQLStr = SQLStr & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ratris_rows AS NEWK),"
            SQLStr = SQLStr & KRateoRisconto & ","
            ' NUMSCAGLIONE counts per header: the first row of a header gets 1, the next 2, and so
            ' on, independent of other headers.
            SQLStr = SQLStr & "(SELECT COALESCE(MAX(NUMSCAGLIONE)+1,1) FROM dt_ratris_rows AS NEWSCAGLIONE WHERE KRATRIS=" & KRateoRisconto & "),"
            SQLStr = SQLStr & DataIniComp & ","
            SQLStr = SQLStr & DataFineCOmp & ","
            ' Amounts are rounded to two decimals with Math.Round (ties to even, so 12.345 becomes
            ' 12.34), and any comma is turned into a dot so the literal is read as a decimal
            ' whatever the current culture's separator.
            SQLStr = SQLStr & Math.Round(Importo, 2).ToString.Replace(",", ".") & ","
            SQLStr = SQLStr & Math.Round(ImportoVa, 2).ToString.Replace(",", ".") & ","
            ' New rows start with AVANZCONTABILIZ, KREGCONT and KREGEXTRARILEV all set to 0.
            SQLStr = SQLStr & 0 & "," 'AVANZCONTABILIZ
            SQLStr = SQLStr & "0,0)"


            Comando = New OdbcCommand(SQLStr, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("@SessionID", Login.SessionID & "")
            Comando.Parameters.AddWithValue("@Utente", Login.Utente & "")
            Comando.Parameters.AddWithValue("@Programma", Login.ApplicazioneDelTab & "")
            If Comando.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciRigaRateoRisconto")

            Dim RetValue As Integer = 0
            ' The new key is read back as the highest CHIAVE whose USERINUSE holds this session
            ' id, inside the same transaction that did the insert.
            SQLStr = "SELECT MAX(CHIAVE) FROM dt_ratris_rows WHERE USERINUSE=?"
            Comando = New OdbcCommand(SQLStr, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("@SessionID", Login.SessionID & "")

            Dim Id As String = Comando.ExecuteScalar & ""
            ' When the SELECT returns nothing the result stays 0; callers treat any value of 0 or
            ' less as failure.
            If Id <> "" Then RetValue = Integer.Parse(Id)

            Return RetValue
        Catch Ex As Exception
            Utility.LogRecord(Ex, "PWNET")
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Runs the whole split in its own transaction, so if any row insert or adjustment fails, every
    ''' row already inserted for this call is rolled back.
    ''' </summary>
    Public Function CalcolaScaglioniRigheRateoRisconto(ByVal KRateoRisconto As Integer, ByVal DataRegConta As Integer) As Boolean

        Dim DBData As OdbcConnection = New OdbcConnection
        Dim Tran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString

            'Apertura database
            DBData.Open()

            Tran = DBData.BeginTransaction

            If CalcolaScaglioniRigheRateoRisconto(DBData, Tran, KRateoRisconto, DataRegConta) = False Then Throw New Exception("er_CalcolaScaglioniRigheRateoRisconto_" & KRateoRisconto)

            Tran.Commit()

            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            ' Tran is still Nothing when Open or BeginTransaction failed, so there is nothing to
            ' roll back in that case.
            If Not Tran Is Nothing Then Tran.Rollback()
            Return False
        Finally
            ' Closes the connection on the error path, where the explicit Close above was skipped.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    Public Function CalcolaScaglioniRigheRateoRisconto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KRateoRisconto As Integer, ByVal DataRegConta As Integer) As Boolean

        Try

            ' A header key of 0 or less means the header was not found.
            Dim ObjRateoRisconto As TestataRateoRisconto = RecuperaTestataRateoRisconto(DBdata, DBdataTran, KRateoRisconto)
            If ObjRateoRisconto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataRateoRisconto_" & KRateoRisconto)

            Return CalcolaScaglioniRigheRateoRisconto(DBdata, DBdataTran, ObjRateoRisconto, DataRegConta)

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try

    End Function

    Public Function CalcolaScaglioniRigheRateoRisconto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ObjRateoRisconto As TestataRateoRisconto, ByVal DataRegConta As Integer) As Boolean

        Try

            Dim ImportoPeriodiPrecedenti As Decimal = 0
            Dim ImportoVaPeriodiPrecedenti As Decimal = 0
            ' Competence dates are stored as yyyyMMdd integers, e.g. 20240115 becomes 15 Jan 2024;
            ' a value that does not parse throws and the method returns False.
            Dim DataCalcolo As DateTime = DateTime.ParseExact(ObjRateoRisconto.DataIniComp.ToString, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())
            Dim DataInizioMese As DateTime = DataCalcolo
            Dim DataFine As DateTime = DateTime.ParseExact(ObjRateoRisconto.DataFinComp.ToString, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())
            ' The day count is inclusive: 1 Jan to 31 Mar 2024 gives 90 + 1 = 91 days.
            Dim NumeroGiorniCompetenza As Integer = CType(DataFine.Subtract(DataCalcolo).TotalDays + 1, Integer)
            Dim MeseIniziale As Integer = DataInizioMese.Month
            ' The daily amounts are not rounded; rounding happens only when each row is written.
            Dim ImportoGiornaliero As Decimal = ObjRateoRisconto.Importo / NumeroGiorniCompetenza
            Dim ImportoVaGiornaliero As Decimal = ObjRateoRisconto.ImportoVa / NumeroGiorniCompetenza
            Dim ImportoResiduo As Decimal = ObjRateoRisconto.Importo
            Dim ImportoVaResiduo As Decimal = ObjRateoRisconto.ImportoVa

            ' A period within one calendar month produces a single row carrying the whole amount,
            ' and no later adjustment is made.
            If DataCalcolo.Year = DataFine.Year AndAlso DataCalcolo.Month = DataFine.Month Then
                If InserisciRigaRateoRisconto(DBdata, DBdataTran, ObjRateoRisconto.Chiave, CInt(DataCalcolo.ToString("yyyyMMdd")), CInt(DataFine.ToString("yyyyMMdd")), ObjRateoRisconto.Importo, ObjRateoRisconto.ImportoVa) <= 0 Then Throw New Exception("er_InserisciRigaRateoRisconto_KRateo_" & ObjRateoRisconto.Chiave)
            Else

                ' For a Risconto whose DataRegConta falls in a year before the competence start, a
                ' zero-amount row is first inserted from DataRegConta to 31 December of that year.
                ' For example, DataRegConta 20231215 and start 20240101 give the row
                ' 20231215–20231231. The first four characters of DataRegConta are taken as the
                ' year.
                If ObjRateoRisconto.Tipo = TipoRateoRisconto.Risconto AndAlso Integer.Parse(DataRegConta.ToString.Substring(0, 4)) < DataInizioMese.Year Then
                    If InserisciRigaRateoRisconto(DBdata, DBdataTran, ObjRateoRisconto.Chiave, DataRegConta, CInt(DataRegConta.ToString.Substring(0, 4) + "1231"), 0, 0) <= 0 Then Throw New Exception("er_InserisciRigaRateoRisconto_KRateo_" & ObjRateoRisconto.Chiave)
                End If

                ' Walks one day at a time and adds each day's amount to the current month's
                ' bucket. DataCalcolo marks where that bucket starts.
                While DataInizioMese <= DataFine

                    ' A month change closes the previous bucket as a row from DataCalcolo to the
                    ' last day of that month.
                    If DataInizioMese.Month <> MeseIniziale Then

                        ' The end date is assembled as year, zero-padded month and days in month,
                        ' e.g. February 2024 gives 20240229.
                        If InserisciRigaRateoRisconto(DBdata, DBdataTran, ObjRateoRisconto.Chiave, DataCalcolo.ToString("yyyyMMdd"), (DataCalcolo.Year & DataCalcolo.Month.ToString.PadLeft(2, "0"c) & DateTime.DaysInMonth(DataCalcolo.Year, (DataCalcolo.Month.ToString.PadLeft(2, "0"c)))), ImportoPeriodiPrecedenti, ImportoVaPeriodiPrecedenti) <= 0 Then Throw New Exception("er_InserisciRigaRateoRisconto_KRateo_" & ObjRateoRisconto.Chiave)
                        ImportoPeriodiPrecedenti = 0
                        ImportoVaPeriodiPrecedenti = 0
                        MeseIniziale = DataInizioMese.Month
                        ' The next bucket starts on the first day of the new month, which is the
                        ' day being processed now.
                        DataCalcolo = DataInizioMese
                    End If
                    ' ImportoResiduo falls by one daily amount per day. After the loop it holds
                    ' only the tiny remainder left by the division.
                    ImportoResiduo -= ImportoGiornaliero
                    ImportoVaResiduo -= ImportoVaGiornaliero

                    ImportoPeriodiPrecedenti += ImportoGiornaliero
                    ImportoVaPeriodiPrecedenti += ImportoVaGiornaliero
                    DataInizioMese = DataInizioMese.AddDays(1)

                End While
                ' The last month is flushed here with its bucket plus that remainder, so the
                ' unrounded amounts of all rows equal the header amount.
                If ImportoPeriodiPrecedenti <> 0 OrElse ImportoResiduo <> 0 Then
                    If InserisciRigaRateoRisconto(DBdata, DBdataTran, ObjRateoRisconto.Chiave, DataCalcolo.ToString("yyyyMMdd"), DataFine.ToString("yyyyMMdd"), ImportoPeriodiPrecedenti + ImportoResiduo, ImportoVaPeriodiPrecedenti + ImportoVaResiduo) <= 0 Then Throw New Exception("er_InserisciRigaRateoRisconto_KRateo_" & ObjRateoRisconto.Chiave)
                End If

                Dim kUltimoScaglioneContabilizzato As Integer = 0
                Dim jsaldoUltimoScaglioneContabilizzato As Decimal = 0
                Dim jsaldovaUltimoScaglioneContabilizzato As Decimal = 0

                Dim TotSaldoRigheStornare As Decimal = 0
                Dim TotSaldoVaRigheStornare As Decimal = 0


                ' Reads back every row of this header that is still at
                ' AvanzamentoContabilizzazione.Nessuno, including the ones just inserted. The
                ' amounts read are the two-decimal values actually stored, and the last row in the
                ' returned order is remembered.
                Dim Righe As ArrayList = RecuperaRigheRateoRiscontoDaKRateoRisconto(DBdata, DBdataTran, ObjRateoRisconto.Chiave, AvanzamentoContabilizzazione.Nessuno)
                If Not Righe Is Nothing AndAlso Righe.Count > 0 Then
                    For Each Rg As FunzioniContabilita.RigaRateoRisconto In Righe
                        TotSaldoRigheStornare += Rg.Importo
                        TotSaldoVaRigheStornare += Rg.ImportoVa

                        kUltimoScaglioneContabilizzato = Rg.Chiave
                        jsaldoUltimoScaglioneContabilizzato = Rg.Importo
                        jsaldovaUltimoScaglioneContabilizzato = Rg.ImportoVa
                    Next
                End If

                ' Rounding each month can leave the stored total off by cents. Example: 100 over 1
                ' Jan to 31 Mar 2024 (91 days) stores 34.07, 31.87 and 34.07, which sum to 100.01.
                ' The -0.01 difference is added to the last returned row, which becomes 34.06.
                If ObjRateoRisconto.Importo - TotSaldoRigheStornare <> 0 OrElse ObjRateoRisconto.ImportoVa - TotSaldoVaRigheStornare <> 0 Then
                    If Not ModificaImportoRigaRateo(DBdata, DBdataTran, kUltimoScaglioneContabilizzato, jsaldoUltimoScaglioneContabilizzato + (ObjRateoRisconto.Importo - TotSaldoRigheStornare), jsaldovaUltimoScaglioneContabilizzato + (ObjRateoRisconto.ImportoVa - TotSaldoVaRigheStornare)) Then Throw New Exception("er_ModificaImportoRigaRateo_" & kUltimoScaglioneContabilizzato)
                End If


            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Standalone wrapper that runs the amount update in its own transaction.
    ''' </summary>
    Public Function ModificaImportoRigaRateo(ByVal Chiave As Integer, ByVal Importo As Decimal, ByVal ImportoVa As Decimal) As Boolean

        Dim DBData As OdbcConnection = New OdbcConnection
        Dim Tran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString

            'Apertura database
            DBData.Open()

            Tran = DBData.BeginTransaction

            If ModificaImportoRigaRateo(DBData, Tran, Chiave, Importo, ImportoVa) = False Then Throw New Exception("er_ModificaImportoRigaRateo_" & Chiave)

            Tran.Commit()

            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not Tran Is Nothing Then Tran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Overwrites IMPORTO and IMPORTOVA of one row and stamps the audit fields. Amounts are rounded
    ''' and dot-formatted the same way as on insert.
    ''' </summary>
    Public Function ModificaImportoRigaRateo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Importo As Decimal, ByVal ImportoVa As Decimal) As Boolean
        Try
            Dim SQLString As String = "UPDATE dt_ratris_rows"
            SQLString = SQLString & " SET PWUTENTE=?,"
            SQLString = SQLString & " PWDATA=CURRENT_TIMESTAMP,"
            SQLString = SQLString & " PWPROGRAMMA=?,"
            SQLString = SQLString & " IMPORTO=" & Math.Round(Importo, 2).ToString.Replace(",", ".") & ","
            SQLString = SQLString & " IMPORTOVA=" & Math.Round(ImportoVa, 2).ToString.Replace(",", ".")
            SQLString = SQLString & " WHERE CHIAVE=" & Chiave
            Dim cmd As New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' The parameter order must match the placeholders: PWUTENTE first, then PWPROGRAMMA.
            cmd.Parameters.AddWithValue("@Utente", Login.Utente & "")
            cmd.Parameters.AddWithValue("@Programma", Login.ApplicazioneDelTab & "")
            Dim Rows As Integer = cmd.ExecuteNonQuery
            ' An update that matches no row counts as failure, so an unknown key comes back as
            ' False.
            If Rows <= 0 Then Throw New Exception("er_ModificaImportoRigaRateo_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Standalone wrapper that runs the posting update in its own transaction.
    ''' </summary>
    Public Function ModificaContabilizzazioneRigaRateo(ByVal Chiave As Integer, ByVal KregCont As Integer, ByVal KRegContExtra As Integer) As Boolean

        Dim DBData As OdbcConnection = New OdbcConnection
        Dim Tran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString

            'Apertura database
            DBData.Open()

            Tran = DBData.BeginTransaction

            If ModificaContabilizzazioneRigaRateo(DBData, Tran, Chiave, KregCont, KRegContExtra) = False Then Throw New Exception("er_ModificaContabilizzazioneRigaRateo_" & Chiave)

            Tran.Commit()

            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not Tran Is Nothing Then Tran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function


    ''' <summary>
    ''' Writes KREGCONT and derives AVANZCONTABILIZ. KregCont &gt; 0 gives Contabilizzato; otherwise
    ''' KRegContExtra &gt; 0 gives ContabilizzatoExtra; otherwise Nessuno. KRegContExtra only
    ''' selects the state and is not stored, e.g. (0, 57) writes KREGCONT=0 with state
    ''' ContabilizzatoExtra.
    ''' </summary>
    Public Function ModificaContabilizzazioneRigaRateo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal KregCont As Integer, ByVal KRegContExtra As Integer) As Boolean
        Try
            Dim SQLString As String = "UPDATE dt_ratris_rows"
            SQLString = SQLString & " SET PWUTENTE=?,"
            SQLString = SQLString & " PWDATA=CURRENT_TIMESTAMP,"
            SQLString = SQLString & " PWPROGRAMMA=?,"
            SQLString = SQLString & " KREGCONT=" & KregCont & ","
            If KregCont > 0 Then
                SQLString = SQLString & " AVANZCONTABILIZ=" & AvanzamentoContabilizzazione.Contabilizzato
            Else
                If KRegContExtra > 0 Then
                    SQLString = SQLString & " AVANZCONTABILIZ=" & AvanzamentoContabilizzazione.ContabilizzatoExtra
                Else
                    SQLString = SQLString & " AVANZCONTABILIZ=" & AvanzamentoContabilizzazione.Nessuno
                End If
            End If
            SQLString = SQLString & " WHERE CHIAVE=" & Chiave
            Dim cmd As New OdbcCommand(SQLString, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@Utente", Login.Utente & "")
            cmd.Parameters.AddWithValue("@Programma", Login.ApplicazioneDelTab & "")
            Dim Rows As Integer = cmd.ExecuteNonQuery
            ' Zero affected rows is reported as failure, the same as in ModificaImportoRigaRateo.
            If Rows <= 0 Then Throw New Exception("er_ModificaContabilizzazioneRigaRateo_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone wrapper around the extra-registration update, using its own transaction.
    ''' </summary>
    Public Function ModificaContabilizzazioneExtraRigaRateo(ByVal Chiave As Integer, ByVal KregCont As Integer) As Boolean

        Dim DBData As OdbcConnection = New OdbcConnection
        Dim Tran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString

            'Apertura database
            DBData.Open()

            Tran = DBData.BeginTransaction

            If ModificaContabilizzazioneExtraRigaRateo(DBData, Tran, Chiave, KregCont) = False Then Throw New Exception("er_ModificaContabilizzazioneRigaRateo_" & Chiave)

            Tran.Commit()

            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not Tran Is Nothing Then Tran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Writes KREGEXTRARILEV and sets AVANZCONTABILIZ to ContabilizzatoExtra when the key is
    ''' positive, otherwise to Nessuno; KREGCONT is left unchanged.
    ''' </summary>
    Public Function ModificaContabilizzazioneExtraRigaRateo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal KregCont As Integer) As Boolean
        Try
            Dim SQLString As String = "UPDATE dt_ratris_rows"
            SQLString = SQLString & " SET PWUTENTE=?,"
            SQLString = SQLString & " PWDATA=CURRENT_TIMESTAMP,"
            SQLString = SQLString & " PWPROGRAMMA=?,"
            SQLString = SQLString & " KREGEXTRARILEV=" & KregCont & ","
            If KregCont > 0 Then
                SQLString = SQLString & " AVANZCONTABILIZ=" & AvanzamentoContabilizzazione.ContabilizzatoExtra
            Else
                SQLString = SQLString & " AVANZCONTABILIZ=" & AvanzamentoContabilizzazione.Nessuno
            End If
            SQLString = SQLString & " WHERE CHIAVE=" & Chiave
            Dim cmd As New OdbcCommand(SQLString, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@Utente", Login.Utente & "")
            cmd.Parameters.AddWithValue("@Programma", Login.ApplicazioneDelTab & "")
            Dim Rows As Integer = cmd.ExecuteNonQuery
            If Rows <= 0 Then Throw New Exception("er_ModificaContabilizzazioneRigaRateo_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone wrapper: the linked registration and the row are deleted in one transaction, so
    ''' both are removed or neither is.
    ''' </summary>
    Public Function EliminaRigaRateoRiscontro(ByVal Chiave As Integer) As Boolean

        Dim DBData As OdbcConnection = New OdbcConnection
        Dim Tran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString

            'Apertura database
            DBData.Open()

            Tran = DBData.BeginTransaction

            If EliminaRigaRateoRiscontro(DBData, Tran, Chiave) = False Then Throw New Exception("er_EliminaRigaRateoRiscontro_" & Chiave)

            Tran.Commit()

            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not Tran Is Nothing Then Tran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function


    Public Function EliminaRigaRateoRiscontro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean

        Try

            ' The row is loaded first so that its KregExtraRilev is known before deleting; a key
            ' of 0 or less means the row was not found.
            Dim ObjRigaRateo As RigaRateoRisconto = RecuperaRigaRateoRisconto(DBdata, DBdataTran, Chiave)
            If ObjRigaRateo.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaRateoRisconto_" & Chiave)

            Return EliminaRigaRateoRiscontro(DBdata, DBdataTran, ObjRigaRateo)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The linked extra registration is deleted before the row, inside the caller's transaction. A
    ''' failure on either step returns False, and the caller's rollback then undoes both.
    ''' </summary>
    Public Function EliminaRigaRateoRiscontro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ObjRigaRateo As RigaRateoRisconto) As Boolean

        Try

            'Cancello la registrazione eventualmente in struttura
            If ObjRigaRateo.KregExtraRilev > 0 Then
                If EliminaRegistrazione(DBdata, DBdataTran, ObjRigaRateo.KregExtraRilev, True, False, False, False, False, True, False, False, False) = False Then Throw New Exception("er_EliminaRegistrazione_K_" & ObjRigaRateo.KregExtraRilev)
            End If

            Dim WhereClauses As New StringCollection

            WhereClauses.Add("CHIAVE=" & ObjRigaRateo.Chiave)

            ' Only a negative result from DeleteRecord is treated as failure; deleting zero rows
            ' still returns True.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ratris_rows", WhereClauses, True) < 0 Then Throw New Exception("er_DeleteRecord")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region " Estrazione intra "

    ''' <summary>
    ''' Maps the DataRow at the enumerator's current position, so the caller must already have
    ''' called MoveNext. A missing column or a failed cast is logged and yields Nothing.
    ''' </summary>
    Public Function RiempiStrutturaEstrazioneIntra(ByVal RigheDati As IEnumerator) As EstrazioneIntra

        Try

            Dim Risultato As New EstrazioneIntra

            ' Current is typed Object, so the row is indexed by column name through late binding.
            Risultato.Chiave = RigheDati.Current("CHIAVE")
            Risultato.TipoEstrazione = CType(RigheDati.Current("TIPOESTRAZIONE"), TipoEstrazioneIntra)
            Risultato.Periodo = CType(RigheDati.Current("PERIODO"), Periodo)
            Risultato.ValiditaDa = RigheDati.Current("VALIDITADA")
            Risultato.ValiditaA = RigheDati.Current("VALIDITAA")
            Risultato.RegConfermata = RigheDati.Current("REGCONFERMATA")
            Risultato.NumRiferimento = RigheDati.Current("NUMERORIFERIMENTO")
            Risultato.CessBeniSMarino = RigheDati.Current("CESSBENISMARINO")
            Risultato.PwInUser = RigheDati.Current("PWINUSER")
            Risultato.PwInDate = RigheDati.Current("PWINDATE")

            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Read-only lookup on its own connection, with no transaction.
    ''' </summary>
    Public Function RecuperaEstrazioneIntra(ByVal Chiave As Integer) As EstrazioneIntra

        Dim DBdata As OdbcConnection = New OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()

            Dim Risultato As EstrazioneIntra = RecuperaEstrazioneIntra(DBdata, Nothing, Chiave)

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
    ''' Convenience overload for callers that hold a connection but no transaction.
    ''' </summary>
    Public Function RecuperaEstrazioneIntra(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As EstrazioneIntra

        Try

            Return RecuperaEstrazioneIntra(DBdata, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    Public Function RecuperaEstrazioneIntra(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As EstrazioneIntra

        Try

            Dim Risultato As New EstrazioneIntra

            Dim SQLString As String = "SELECT * FROM dt_intra WHERE CHIAVE=" & Chiave

            Dim Cmd As New OdbcCommand(SQLString, DBdata)
            ' The command joins the transaction only when one is passed, so reads inside a
            ' caller's transaction see its uncommitted changes.
            If Not DBdataTran Is Nothing Then Cmd = New OdbcCommand(SQLString, DBdata, DBdataTran)

            Dim da As New OdbcDataAdapter(Cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            Dim RigheDati As System.Collections.IEnumerator
            RigheDati = dt.Rows.GetEnumerator

            ' When no row matches, the new empty EstrazioneIntra with default fields is returned.
            ' When several rows match, the last one wins. If mapping a row fails, the result
            ' becomes Nothing.
            While RigheDati.MoveNext
                Risultato = RiempiStrutturaEstrazioneIntra(RigheDati)
            End While

            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region

End Class
