' Writes, flags, reads and deletes extraction headers in dt_lipe and their per-period totals in
' dt_lipe_total. Most operations come as a pair: a wrapper opens its own connection from
' Login.DBAziendaString, starts a transaction, calls the overload that takes a connection and
' transaction, then commits, or rolls back if that overload reports failure. The overloads do the
' SQL and report errors by logging and returning False, -1 or Nothing rather than throwing, so the
' caller that owns the transaction decides whether to roll back. Reads and bulk deletes only see
' rows of the current company (or rows with no company) whose STATO is empty. Deleting a header
' first deletes its totals, fetched through the same connection and transaction.
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniContabilita


    ''' <summary>
    ''' Inserts one header row on the caller's connection and transaction and returns its new
    ''' CHIAVE. It returns 0 if the key cannot be read back, and -1 on any error. It never commits
    ''' or rolls back; that is left to whoever owns DBdataTran. The three groups of parameters
    ''' ending in 01, 02 and 03 fill three parallel column groups with the same layout.
    ''' </summary>
    Public Function InserisciEstrazioneLipe(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Anno As Integer, ByVal Periodo As Periodo,
                                            ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, ByVal PIVaContr As String, ByVal CFContr As String, ByVal FirmaContr As Boolean,
                                            ByVal CFDIchiarante As String, ByVal CodCarica As Integer, ByVal CFSocDich As String, ByVal CFIncaricato As String,
                                            ByVal ImpegnoTrasm As ImpegnoTrasmissione, ByVal DataImpegno As Integer, ByVal FirmaImpegno As Boolean, ByVal MetodoAcconto As MetodoAcconto,
                                            ByVal SubForn01 As Boolean, ByVal EventEcc01 As EventiEccezionaliLIPE, ByVal OperazStraord01 As Boolean, ByVal CreditoIvaAnnoPrec01 As Decimal,
                                            ByVal CreditiImposta01 As Decimal, ByVal AccontoDovuto01 As Decimal, ByVal DebitoIva01 As Decimal, ByVal CreditoIvaPerPrec01 As Decimal,
                                            ByVal SubForn02 As Boolean, ByVal EventEcc02 As EventiEccezionaliLIPE, ByVal OperazStraord02 As Boolean, ByVal CreditoIvaAnnoPrec02 As Decimal,
                                            ByVal CreditiImposta02 As Decimal, ByVal AccontoDovuto02 As Decimal, ByVal DebitoIva02 As Decimal, ByVal CreditoIvaPerPrec02 As Decimal,
                                            ByVal SubForn03 As Boolean, ByVal EventEcc03 As EventiEccezionaliLIPE, ByVal OperazStraord03 As Boolean, ByVal CreditoIvaAnnoPrec03 As Decimal,
                                            ByVal CreditiImposta03 As Decimal, ByVal AccontoDovuto03 As Decimal, ByVal DebitoIva03 As Decimal, ByVal CreditoIvaPerPrec03 As Decimal) As Integer
        Try

            ' Check Licenza
            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            Dim sStringaQuery As String = ""
            Dim CMD As OdbcCommand = Nothing

            ' *************************************************************************************
            ' INSERISCO IL TESTATA DATI (dt_lipe)
            ' *************************************************************************************

            sStringaQuery = "INSERT INTO dt_lipe " & _
                    "(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,ANNO,PERIODO,VALIDITADA,VALIDITAA,INVIATO,PIVACONTR,CFCONTR,FIRMACONTR,CFDICHIARANTE,CODCARICA,CFSOCDICH,CFINCARICATO," & _
                    "IMPEGNOTRASMISSIONE,DATAIMPEGNO,FIRMAIMPEGNO,METODOACCONTO,"

            ' The three column groups must list their columns in exactly the same order as the
            ' values appended for SubForn01 through CreditoIvaPerPrec03 below. Adding or moving a
            ' column means changing both places.
            sStringaQuery &= " SUBFORN01,EVENTECC01,OPERAZSTRAORD01,CREDIVAANNOPREC01,CREDITIIMPOSTA01,ACCONTODOVUTO01,DEBITOIVA01,CREDITOIVAPERPREC01,"

            sStringaQuery &= " SUBFORN02,EVENTECC02,OPERAZSTRAORD02,CREDIVAANNOPREC02,CREDITIIMPOSTA02,ACCONTODOVUTO02,DEBITOIVA02,CREDITOIVAPERPREC02,"

            sStringaQuery &= " SUBFORN03,EVENTECC03,OPERAZSTRAORD03,CREDIVAANNOPREC03,CREDITIIMPOSTA03,ACCONTODOVUTO03,DEBITOIVA03,CREDITOIVAPERPREC03,"

            sStringaQuery &= " PWINUSER,PWINDATE)"

            ' INUSE is written as 0 and PRGINUSE as an empty literal. The first placeholder
            ' receives the session id bound as @USERINUSE.
            sStringaQuery &= " VALUES(0,?,'',"

            ' PWDATA is set by the database clock. The next two placeholders are PWUTENTE and
            ' PWPROGRAMMA.
            sStringaQuery &= "CURRENT_TIMESTAMP,?,?,"

            ' DITTA comes from a placeholder. STATO is stored empty, which is the state that the
            ' read queries in this class filter on.
            sStringaQuery &= "?,'',"
            'Chiave
            sStringaQuery &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_lipe AS NEWK),"
            ' Integer and enum arguments are concatenated straight into the SQL. Enums such as
            ' Periodo, ImpegnoTrasmissione and MetodoAcconto end up as their numeric values.
            sStringaQuery &= Anno & ","         'Anno
            sStringaQuery &= Periodo & ","      'Periodo
            sStringaQuery &= ValiditaDa & ","   'Validita Da
            sStringaQuery &= ValiditaA & ","   'Validita A
            ' A new extraction always starts as not sent. ModificaStatoInviatoLipe changes it
            ' later.
            sStringaQuery &= Utility.Convert_BooleanToInt(False) & ","          'Inviato
            sStringaQuery &= "?,"     'Partita IVA Contribuente
            sStringaQuery &= "?,"       'Codice Fiscale Contribuente
            sStringaQuery &= Utility.Convert_BooleanToInt(FirmaContr) & ","      'Firma contribuente
            sStringaQuery &= "?,"       'Codice Fiscale dichiarante
            sStringaQuery &= CodCarica & ","    'Codice carica dichiarante
            sStringaQuery &= "?,"       'C.F. Soc che ha predisposto Dich
            sStringaQuery &= "?,"       'Codice fiscale dell'incaricato
            sStringaQuery &= ImpegnoTrasm & ","    'Impegno trasmissione
            sStringaQuery &= DataImpegno & ","    'Data impegno
            sStringaQuery &= Utility.Convert_BooleanToInt(FirmaImpegno) & ","     'Firma impegno
            sStringaQuery &= MetodoAcconto & ","    'Metodo acconto
            sStringaQuery &= Utility.Convert_BooleanToInt(SubForn01) & ","     'Subforn 01
            sStringaQuery &= EventEcc01 & ","    'Eventi Eccezionali 01
            sStringaQuery &= Utility.Convert_BooleanToInt(OperazStraord01) & ","     'Operazioni straordinarie 01

            ' Each amount is rounded to two decimals and any comma is replaced by a dot. This
            ' keeps the SQL literal valid under a culture with a comma decimal separator. For
            ' example, 1234.567 rounds to 1234.57, which such a culture prints as "1234,57"; the
            ' replace turns it into 1234.57.
            sStringaQuery &= Math.Round(CreditoIvaAnnoPrec01, 2).ToString.Replace(",", ".") & ","
            sStringaQuery &= Math.Round(CreditiImposta01, 2).ToString.Replace(",", ".") & ","
            sStringaQuery &= Math.Round(AccontoDovuto01, 2).ToString.Replace(",", ".") & ","
            sStringaQuery &= Math.Round(DebitoIva01, 2).ToString.Replace(",", ".") & ","
            sStringaQuery &= Math.Round(CreditoIvaPerPrec01, 2).ToString.Replace(",", ".") & ","

            sStringaQuery &= Utility.Convert_BooleanToInt(SubForn02) & ","     'Subforn 02
            sStringaQuery &= EventEcc02 & ","    'Eventi Eccezionali 02
            sStringaQuery &= Utility.Convert_BooleanToInt(OperazStraord02) & ","     'Operazioni straordinarie 02

            sStringaQuery &= Math.Round(CreditoIvaAnnoPrec02, 2).ToString.Replace(",", ".") & ","
            sStringaQuery &= Math.Round(CreditiImposta02, 2).ToString.Replace(",", ".") & ","
            sStringaQuery &= Math.Round(AccontoDovuto02, 2).ToString.Replace(",", ".") & ","
            sStringaQuery &= Math.Round(DebitoIva02, 2).ToString.Replace(",", ".") & ","
            sStringaQuery &= Math.Round(CreditoIvaPerPrec02, 2).ToString.Replace(",", ".") & ","

            sStringaQuery &= Utility.Convert_BooleanToInt(SubForn03) & ","     'Subforn 03
            sStringaQuery &= EventEcc03 & ","    'Eventi Eccezionali 03
            sStringaQuery &= Utility.Convert_BooleanToInt(OperazStraord03) & ","     'Operazioni straordinarie 03

            sStringaQuery &= Math.Round(CreditoIvaAnnoPrec03, 2).ToString.Replace(",", ".") & ","
            sStringaQuery &= Math.Round(CreditiImposta03, 2).ToString.Replace(",", ".") & ","
            sStringaQuery &= Math.Round(AccontoDovuto03, 2).ToString.Replace(",", ".") & ","
            sStringaQuery &= Math.Round(DebitoIva03, 2).ToString.Replace(",", ".") & ","
            sStringaQuery &= Math.Round(CreditoIvaPerPrec03, 2).ToString.Replace(",", ".") & ","

            ' Utente,Data inserimento
            sStringaQuery &= "?,"
            ' PWINDATE is written as an eight-digit year-month-day value taken from the local
            ' clock. PWDATA, by contrast, uses the database timestamp.
            sStringaQuery &= DateTime.Now.ToString("yyyyMMdd") & ")"
            ' ODBC binds ? placeholders by position, not by name. The ten AddWithValue calls below
            ' must stay in the same order as the placeholders in the text: USERINUSE, PWUTENTE,
            ' PWPROGRAMMA, DITTA, the five tax-code fields, then PWINUSER.
            CMD = New OdbcCommand(sStringaQuery, DBdata, DBdataTran)
            CMD.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            CMD.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            CMD.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            CMD.Parameters.AddWithValue("@DITTA", Utility.ValidateString(Login.Azienda, MatchType.NotEmpty) & "")
            CMD.Parameters.AddWithValue("@PIVACONTR", Utility.ValidateString(PIVaContr, MatchType.NotEmpty) & "")
            CMD.Parameters.AddWithValue("@CFCONTR", Utility.ValidateString(CFContr, MatchType.NotEmpty) & "")
            CMD.Parameters.AddWithValue("@CFDICHIARANTE", Utility.ValidateString(CFDIchiarante, MatchType.NotEmpty) & "")
            CMD.Parameters.AddWithValue("@CFSOCDICH", Utility.ValidateString(CFSocDich, MatchType.NotEmpty) & "")
            CMD.Parameters.AddWithValue("@CFINCARICATO", Utility.ValidateString(CFIncaricato, MatchType.NotEmpty) & "")
            CMD.Parameters.AddWithValue("@PWINUSER", Utility.ValidateString(Login.Utente, MatchType.NotEmpty) & "")

            ' Exactly one affected row counts as success. Any other count is raised as an error so
            ' the method returns -1.
            If CMD.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciEstrazioneLipe")


            'Query Returing id 
            Dim NewKey As Integer = 0
            ' The new key is read back as the highest CHIAVE carrying this session's USERINUSE,
            ' within the same transaction, so the uncommitted insert is visible.
            sStringaQuery = "SELECT MAX(CHIAVE) FROM dt_lipe WHERE USERINUSE=?"
            CMD = New OdbcCommand(sStringaQuery, DBdata, DBdataTran)
            CMD.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            ' If the scalar is null or DBNull, concatenating it with an empty string gives an
            ' empty string. The parse is then skipped and 0 is returned.
            Dim result As String = CMD.ExecuteScalar & ""
            If result <> "" Then NewKey = Integer.Parse(result)
            Return NewKey

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Self-contained variant that owns its connection and transaction. It commits only if the
    ''' transactional overload succeeds, and otherwise logs, rolls back and returns False.
    ''' </summary>
    Public Function ModificaStatoInviatoLipe(ByVal Chiave As Integer, ByVal Inviato As Boolean) As Boolean

        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction
            ' A False result is turned into an exception so that control reaches the Catch, which
            ' performs the rollback.
            If ModificaStatoInviatoLipe(DBAzienda, DBAziendaTran, Chiave, Inviato) = False Then Throw New Exception("er_ModificaStatoInviatoLipe_" & Chiave)
            DBAziendaTran.Commit()
            DBAzienda.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBAziendaTran Is Nothing Then DBAziendaTran.Rollback()
            Return False
        Finally
            ' Runs on both paths, so the connection is also closed when an exception occurred
            ' before the explicit Close.
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sets the INVIATO flag of one header through Utility.SetFlag, filtering by CHIAVE. It does
    ''' not commit; the caller's transaction decides.
    ''' </summary>
    Public Function ModificaStatoInviatoLipe(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Inviato As Boolean) As Boolean
        Try
            Dim FiltroKey As New StringCollection

            FiltroKey.Add("CHIAVE=" & Chiave)

            ' The flag update must report exactly 1. A missing key (0) or more than one match both
            ' count as failure and return False.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_lipe", Inviato, "INVIATO", FiltroKey) <> 1 Then Throw New Exception("er_ModificaStatoInviatoLipe_" & Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Self-contained variant of the deletion by validity. Because every matching extraction is
    ''' deleted inside one transaction, a failure on any of them rolls back all of them.
    ''' </summary>
    Public Function EliminaEstrazioneLipeDaValidita(ByVal ValiditaDa As Integer) As Boolean

        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction
            If EliminaEstrazioneLipeDaValidita(DBAzienda, DBAziendaTran, ValiditaDa) = False Then Throw New Exception("er_EliminaEstrazioneLipeDaValidita_" & ValiditaDa)
            DBAziendaTran.Commit()
            DBAzienda.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If Not DBAziendaTran Is Nothing Then DBAziendaTran.Rollback()
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes every unsent extraction of the current company whose validity range contains
    ''' ValiditaDa. For example, a value of 20 matches a row with VALIDITADA 10 and VALIDITAA 30,
    ''' but not one with VALIDITAA 15. Extractions already marked as sent are kept.
    ''' </summary>
    Public Function EliminaEstrazioneLipeDaValidita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ValiditaDa As Integer) As Boolean
        Try
            Dim CMD As OdbcCommand = Nothing
            Dim sSql As String
            sSql = "SELECT CHIAVE FROM dt_lipe"
            sSql &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') "
            sSql &= " AND INVIATO=" & Utility.Convert_BooleanToInt(False)
            sSql &= " AND VALIDITADA<=" & ValiditaDa & " AND VALIDITAA>=" & ValiditaDa
            ' A Nothing transaction is allowed. The command then runs outside any transaction.
            If Not DBdataTran Is Nothing Then
                CMD = New OdbcCommand(sSql, DBdata, DBdataTran)
            Else
                CMD = New OdbcCommand(sSql, DBdata)
            End If
            CMD.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            ' All matching keys are loaded into a DataTable before any deletion starts. The
            ' deletes therefore do not interfere with an open reader on the same connection.
            Dim Adapter As New OdbcDataAdapter(CMD)
            Dim record As New DataTable
            Adapter.Fill(record)

            Dim MyEnum As IEnumerator = record.Rows.GetEnumerator

            While (MyEnum.MoveNext())
                ' The first extraction that fails to delete stops the loop. Deletions already done
                ' stay pending in the caller's transaction, so the caller's rollback is needed to
                ' undo them.
                If EliminaEstrazioneLipe(DBdata, DBdataTran, MyEnum.Current("CHIAVE")) = False Then Throw New Exception("er_EliminaEstrazioneLipe_" & MyEnum.Current("CHIAVE"))
            End While
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Self-contained variant of the single-extraction delete. It commits the removal of the totals
    ''' and the header together, or rolls back both.
    ''' </summary>
    Public Function EliminaEstrazioneLipe(ByVal KEstrazione As Integer) As Boolean
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction
            If EliminaEstrazioneLipe(DBAzienda, DBAziendaTran, KEstrazione) = False Then Throw New Exception("er_EliminaEstrazioneLipe_" & KEstrazione)
            DBAziendaTran.Commit()
            DBAzienda.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If Not DBAziendaTran Is Nothing Then DBAziendaTran.Rollback()
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Removes one extraction. Its totals, found by KESTRAZIONE, are deleted first, each through
    ''' EliminaTotaleLipe, and only then the header row.
    ''' </summary>
    Public Function EliminaEstrazioneLipe(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KEstrazione As Integer) As Boolean
        Try
            Dim ElencoTotali As ArrayList = RecuperaListaTotaliLipeDaKEstrazione(DBdata, DBdataTran, KEstrazione)

            ' A Nothing list, which the lookup returns after logging an error, is handled the same
            ' way as an empty one. In both cases the method goes straight to deleting the header.
            If Not ElencoTotali Is Nothing AndAlso ElencoTotali.Count > 0 Then   'Se sono stati trovati totali
                For Each ProgEl As LipeTotali In ElencoTotali
                    'Cancello il totale della lipe
                    If EliminaTotaleLipe(DBdata, DBdataTran, ProgEl.Chiave) = False Then Throw New Exception("er_EliminaTotaleLipe_" & ProgEl.Chiave)
                Next
            End If


            Dim Filtro As New StringCollection
            Filtro.Add("CHIAVE=" & KEstrazione)

            ' elimino la testata
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_lipe", Filtro, True) < 0 Then Throw New Exception("er_DeleteRecord")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the row at the enumerator's current position into a LipeTotali. The caller must
    ''' already have called MoveNext. A missing column or a failed conversion is logged and returns
    ''' Nothing, and that Nothing is what the list and single-row readers then receive.
    ''' </summary>
    Public Function RiempiStrutturaLipeTotali(ByVal RigheDati As IEnumerator) As LipeTotali
        Dim Testata As LipeTotali
        Try
            'Trascrizione su variabile di ciò che è uscito dalla query
            Testata = New LipeTotali
            With Testata
                .Chiave = RigheDati.Current("CHIAVE")
                .KEstrazione = RigheDati.Current("KESTRAZIONE")
                .PeriodoIva = RigheDati.Current("PERIODOIVA")
                .TotaleOperazAttive = RigheDati.Current("TOTATTIVO")
                .TotaleOperazPassive = RigheDati.Current("TOTPASSIVO")
                .IvaEsigibile = RigheDati.Current("IVAESIG")
                .IvaDetratta = RigheDati.Current("IVADETR")
                .VersamentiAutoUE = RigheDati.Current("VERSAMENTIAUTOUE")
                .PwInUser = RigheDati.Current("PWINUSER")
                .PwInDate = RigheDati.Current("PWINDATE")
            End With
            Return Testata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Read-only variant: it opens its own connection and passes Nothing as the transaction, so no
    ''' commit or rollback is involved.
    ''' </summary>
    Public Function RecuperaTotaleLipe(ByVal Chiave As Integer) As LipeTotali

        Dim DBAzienda As New OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            Dim Testata As LipeTotali = RecuperaTotaleLipe(DBAzienda, Nothing, Chiave)

            DBAzienda.Close()
            Return Testata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses a connection supplied by the caller without a transaction. It delegates to the full
    ''' overload.
    ''' </summary>
    Public Function RecuperaTotaleLipe(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As LipeTotali
        Try
            Return RecuperaTotaleLipe(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up one total by CHIAVE. If no row matches, it returns a new, empty LipeTotali rather
    ''' than Nothing. If several rows matched, the last one read would win. Nothing is returned only
    ''' after an error.
    ''' </summary>
    Public Function RecuperaTotaleLipe(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As LipeTotali
        Try
            Dim Testata As New LipeTotali

            Dim Sql As String = "SELECT * FROM dt_lipe_total WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            Sql &= " AND CHIAVE=" & Chiave
            ' The command is first built without a transaction and rebuilt with one only when
            ' DBdataTran is supplied.
            Dim CMD As New OdbcCommand(Sql, DBdata)
            If Not DBdataTran Is Nothing Then CMD = New OdbcCommand(Sql, DBdata, DBdataTran)
            CMD.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim ToPadWadord As New OdbcDataAdapter(CMD)
            Dim dbTableRead As New DataTable
            ToPadWadord.Fill(dbTableRead)

            Dim MyEnum As IEnumerator = dbTableRead.Rows.GetEnumerator

            While (MyEnum.MoveNext())
                Testata = RiempiStrutturaLipeTotali(MyEnum)
            End While
            Return Testata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and returns the totals of one extraction, or Nothing if opening or
    ''' reading fails.
    ''' </summary>
    Public Function RecuperaListaTotaliLipeDaKEstrazione(ByVal KEstrazione As Integer) As ArrayList
        Dim DBAzienda As New OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            Dim ElencoDichIva As New ArrayList
            ElencoDichIva = RecuperaListaTotaliLipeDaKEstrazione(DBAzienda, Nothing, KEstrazione)
            DBAzienda.Close()
            Return ElencoDichIva
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's connection without a transaction. It delegates to the full overload.
    ''' </summary>
    Public Function RecuperaListaTotaliLipeDaKEstrazione(ByRef DBdata As OdbcConnection, ByVal KEstrazione As Integer) As ArrayList
        Try
            Return RecuperaListaTotaliLipeDaKEstrazione(DBdata, Nothing, KEstrazione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the totals of one extraction ordered by PERIODOIVA ascending. The list is empty when
    ''' nothing matches, and Nothing is returned on error. EliminaEstrazioneLipe relies on this list
    ''' to know which totals to remove.
    ''' </summary>
    Public Function RecuperaListaTotaliLipeDaKEstrazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KEstrazione As Integer) As ArrayList
        Try
            Dim ElencoTotali As New ArrayList

            Dim Sql As String = "SELECT * FROM dt_lipe_total WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            Sql &= " AND KESTRAZIONE=" & KEstrazione
            Sql &= " ORDER BY PERIODOIVA ASC"
            Dim CMD As New OdbcCommand(Sql, DBdata)
            If Not DBdataTran Is Nothing Then CMD = New OdbcCommand(Sql, DBdata, DBdataTran)
            CMD.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim ToPadWadord As New OdbcDataAdapter(CMD)
            Dim dbTableRead As New DataTable
            ToPadWadord.Fill(dbTableRead)

            Dim MyEnum As IEnumerator = dbTableRead.Rows.GetEnumerator

            While (MyEnum.MoveNext())
                ' Each row is mapped by RiempiStrutturaLipeTotali, so an unreadable row adds a
                ' Nothing entry instead of stopping the loop.
                ElencoTotali.Add(RiempiStrutturaLipeTotali(MyEnum))
            End While
            Return ElencoTotali
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ' ########################################################
    ' INSERIMENTO TOTALI LIPE
    ' ########################################################

    Public Function InserisciTotaliLipe(ByVal KEstrazione As Integer, ByVal PeriodoIva As Periodo, ByVal TotaleOperazAttive As Decimal, ByVal TotaleOperazPassive As Decimal, ByVal IvaEsigibile As Decimal, ByVal IvaDetratta As Decimal, ByVal VersamentiAutoUE As Decimal) As Integer
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction
            Dim Chiave As Integer = InserisciTotaliLipe(DBAzienda, DBAziendaTran, KEstrazione, PeriodoIva, TotaleOperazAttive, TotaleOperazPassive, IvaEsigibile, IvaDetratta, VersamentiAutoUE)
            ' Zero is rejected as well as -1, so a key that could not be read back also discards
            ' the insert.
            If Chiave <= 0 Then Throw New Exception("er_InserisciTotaliLipe")
            DBAziendaTran.Commit()
            DBAzienda.Close()
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If Not DBAziendaTran Is Nothing Then DBAziendaTran.Rollback()
            Return -1
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function


End Class
