' Reads and writes LIPE records in the dt_lipe table over ODBC, as part of FunzioniContabilita.
' RiempiStrutturaLipe turns the current row of a DataTable enumerator into a Lipe object, and the
' query methods call it for each row they read. RecuperaLipe, RecuperaLipeDaAnnoPeriodo and
' ControllaGenerazioneDatiLipe each come in three overloads. The first opens its own connection
' from Login.DBAziendaString, the second uses a caller's open connection, and both pass the work
' to the third, which takes an optional transaction. InserisciEstrazioneLipe wraps an insert in
' its own transaction. Failures are logged and become Nothing, False or -1 instead of exceptions.
Imports System.Data.Odbc
Imports TelnoVan.Utility
Imports System.Drawing.Printing
Imports Ionic.Zip
Imports TelnoVan

Partial Public Class FunzioniContabilita

#Region "Strutture"

#End Region

#Region "Funzioni ReadOnly"

    ''' <summary>
    ''' Reads the row at the enumerator's current position and never advances it, so the caller must
    ''' already have called MoveNext. Each column is assigned through late binding with implicit
    ''' conversion, and the enum columns are cast with CType. A missing column or a value that
    ''' cannot be converted is logged, and the method returns Nothing instead of a partly filled
    ''' Lipe.
    ''' </summary>
    Public Function RiempiStrutturaLipe(ByVal RigheDati As IEnumerator) As Lipe

        Try

            Dim Dati As New Lipe

            Dati.Chiave = RigheDati.Current("CHIAVE")
            Dati.Anno = RigheDati.Current("ANNO")
            Dati.Periodo = CType(RigheDati.Current("PERIODO"), Periodo)
            Dati.ValiditaDa = RigheDati.Current("VALIDITADA")
            Dati.ValiditaA = RigheDati.Current("VALIDITAA")
            Dati.MetodoAcconto = CType(RigheDati.Current("METODOACCONTO"), MetodoAcconto)
            Dati.Inviato = RigheDati.Current("INVIATO")

            Dati.PIvaContr = RigheDati.Current("PIVACONTR")
            Dati.CFContr = RigheDati.Current("CFCONTR")
            Dati.FirmaContr = RigheDati.Current("FIRMACONTR")

            Dati.CFDichiarante = RigheDati.Current("CFDICHIARANTE")
            Dati.CodCarica = RigheDati.Current("CODCARICA")
            Dati.CFSocDich = RigheDati.Current("CFSOCDICH")
            Dati.CFIncaricato = RigheDati.Current("CFINCARICATO")

            Dati.ImpegnoTrasmissione = CType(RigheDati.Current("IMPEGNOTRASMISSIONE"), ImpegnoTrasmissione)
            Dati.DataImpegno = RigheDati.Current("DATAIMPEGNO")
            Dati.FirmaImpegno = RigheDati.Current("FIRMAIMPEGNO")

            ' The blocks ending in 01, 02 and 03 hold the same set of values, one group for each
            ' suffix, read from column names that follow the same pattern.
            Dati.SubForn01 = RigheDati.Current("SUBFORN01")
            Dati.EventEcc01 = CType(RigheDati.Current("EVENTECC01"), EventiEccezionaliLIPE)
            Dati.OperazStraord01 = RigheDati.Current("OPERAZSTRAORD01")
            Dati.CreditoIvaAnnoPrec01 = RigheDati.Current("CREDIVAANNOPREC01")
            Dati.CreditiImposta01 = RigheDati.Current("CREDITIIMPOSTA01")
            Dati.AccontoDovuto01 = RigheDati.Current("ACCONTODOVUTO01")
            Dati.DebitoIva01 = RigheDati.Current("DEBITOIVA01")
            Dati.CreditoIvaPerPrec01 = RigheDati.Current("CREDITOIVAPERPREC01")

            Dati.SubForn02 = RigheDati.Current("SUBFORN02")
            Dati.EventEcc02 = CType(RigheDati.Current("EVENTECC02"), EventiEccezionaliLIPE)
            Dati.OperazStraord02 = RigheDati.Current("OPERAZSTRAORD02")
            Dati.CreditoIvaAnnoPrec02 = RigheDati.Current("CREDIVAANNOPREC02")
            Dati.CreditiImposta02 = RigheDati.Current("CREDITIIMPOSTA02")
            Dati.AccontoDovuto02 = RigheDati.Current("ACCONTODOVUTO02")
            Dati.DebitoIva02 = RigheDati.Current("DEBITOIVA02")
            Dati.CreditoIvaPerPrec02 = RigheDati.Current("CREDITOIVAPERPREC02")

            Dati.SubForn03 = RigheDati.Current("SUBFORN03")
            Dati.EventEcc03 = CType(RigheDati.Current("EVENTECC03"), EventiEccezionaliLIPE)
            Dati.OperazStraord03 = RigheDati.Current("OPERAZSTRAORD03")
            Dati.CreditoIvaAnnoPrec03 = RigheDati.Current("CREDIVAANNOPREC03")
            Dati.CreditiImposta03 = RigheDati.Current("CREDITIIMPOSTA03")
            Dati.AccontoDovuto03 = RigheDati.Current("ACCONTODOVUTO03")
            Dati.DebitoIva03 = RigheDati.Current("DEBITOIVA03")
            Dati.CreditoIvaPerPrec03 = RigheDati.Current("CREDITOIVAPERPREC03")

            Dati.PwInUser = RigheDati.Current("PWINUSER")
            Dati.PwInDate = RigheDati.Current("PWINDATE")

            Return Dati

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Owns its connection: it opens the connection, delegates with no transaction, then closes it.
    ''' The Finally block closes it again when State is not Closed (0), which covers an exception
    ''' that skipped the first Close.
    ''' </summary>
    Public Function RecuperaLipe(ByVal Chiave As Integer) As Lipe
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            RecuperaLipe = RecuperaLipe(DBdata, Nothing, Chiave)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs on the caller's open connection without a transaction and leaves that connection open.
    ''' </summary>
    Public Function RecuperaLipe(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As Lipe
        Try
            Return RecuperaLipe(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Each matching row is mapped and overwrites LipeInfo, so if there are several rows the last
    ''' one wins. With no matching row the result is a new, empty Lipe, not Nothing. A Nothing
    ''' result therefore means the query or the row mapping failed, not that the key was missing.
    ''' </summary>
    Public Function RecuperaLipe(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Lipe
        Try
            Dim LipeInfo As New Lipe

            Dim Sel As String = "SELECT * FROM dt_lipe WHERE CHIAVE=" & Chiave
            Dim Cmd As New OdbcCommand(Sel, DBdata)
            ' With a transaction, the command is rebuilt bound to it so the query runs inside the
            ' caller's transaction. The first command is simply replaced.
            If Not DBdataTran Is Nothing Then Cmd = New OdbcCommand(Sel, DBdata, DBdataTran)
            Dim TR As New OdbcDataAdapter(Cmd)
            Dim dt As New DataTable

            TR.Fill(dt)
            Dim myEnumerator As IEnumerator = dt.Rows.GetEnumerator

            While myEnumerator.MoveNext

                LipeInfo = RiempiStrutturaLipe(myEnumerator)

            End While

            Return LipeInfo

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Follows the same connection pattern as the key-based RecuperaLipe but selects by year and
    ''' period.
    ''' </summary>
    Public Function RecuperaLipeDaAnnoPeriodo(ByVal Anno As Integer, ByVal Periodo As Periodo) As Lipe
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            RecuperaLipeDaAnnoPeriodo = RecuperaLipeDaAnnoPeriodo(DBdata, Nothing, Anno, Periodo)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaLipeDaAnnoPeriodo(ByRef DBdata As OdbcConnection, ByVal Anno As Integer, ByVal Periodo As Periodo) As Lipe
        Try
            Return RecuperaLipeDaAnnoPeriodo(DBdata, Nothing, Anno, Periodo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaLipeDaAnnoPeriodo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Anno As Integer, ByVal Periodo As Periodo) As Lipe
        Try
            Dim LipeInfo As New Lipe

            ' Anno and Periodo are concatenated straight into the SQL and compared with the stored
            ' columns. PERIODO is the same column that RiempiStrutturaLipe casts back to Periodo.
            ' As with lookup by key, several matches leave the last row, and no match leaves an
            ' empty Lipe.
            Dim Sel As String = "SELECT * FROM dt_lipe WHERE ANNO=" & Anno & " AND PERIODO=" & Periodo
            Dim Cmd As New OdbcCommand(Sel, DBdata)
            If Not DBdataTran Is Nothing Then Cmd = New OdbcCommand(Sel, DBdata, DBdataTran)
            Dim TR As New OdbcDataAdapter(Cmd)
            Dim dt As New DataTable

            TR.Fill(dt)
            Dim myEnumerator As IEnumerator = dt.Rows.GetEnumerator

            While myEnumerator.MoveNext

                LipeInfo = RiempiStrutturaLipe(myEnumerator)

            End While

            Return LipeInfo

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Opens its own connection and a transaction and runs the check inside that transaction. On an
    ''' exception the transaction is rolled back when it exists, and the method returns False.
    ''' </summary>
    Public Function ControllaGenerazioneDatiLipe(ByVal ValiditaDa As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBDataTran = DBdata.BeginTransaction

            ControllaGenerazioneDatiLipe = ControllaGenerazioneDatiLipe(DBdata, DBDataTran, ValiditaDa)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs the check on the caller's connection with no transaction.
    ''' </summary>
    Public Function ControllaGenerazioneDatiLipe(ByRef DBData As OdbcConnection, ByVal ValiditaDa As Integer) As Boolean
        Try
            Return ControllaGenerazioneDatiLipe(DBData, Nothing, ValiditaDa)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when no blocking row exists. A row blocks when it is marked sent, has a
    ''' null or empty STATO, belongs to the current company or to none, and has a VALIDITADA to
    ''' VALIDITAA range that contains ValiditaDa. Example: a sent row with VALIDITADA=100 and
    ''' VALIDITAA=200 gives a count of 1 for ValiditaDa=150, so the result is False; for
    ''' ValiditaDa=201 the row is not counted. Because errors also return False, False can mean
    ''' either a blocking row or a failure.
    ''' </summary>
    Public Function ControllaGenerazioneDatiLipe(ByRef DBData As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ValiditaDa As Integer) As Boolean
        Try
            Dim Cmd As OdbcCommand = Nothing

            Dim Sql As String = "SELECT COUNT(*) FROM dt_lipe"
            ' DITTA is bound through the positional ? placeholder, so ODBC matches parameters by
            ' order and the @DITTA name only labels it. Rows whose DITTA is null or empty count
            ' for every company.
            Sql &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') "
            ' INVIATO is compared with the integer form of True produced by
            ' Utility.Convert_BooleanToInt, the same form used for the stored flag.
            Sql &= " AND INVIATO=" & Utility.Convert_BooleanToInt(True)
            Sql &= " AND VALIDITADA<=" & ValiditaDa & " AND VALIDITAA>=" & ValiditaDa

            If Not DBdataTran Is Nothing Then
                Cmd = New OdbcCommand(Sql, DBData, DBdataTran)
            Else
                Cmd = New OdbcCommand(Sql, DBData)
            End If
            ' A Nothing Login.Azienda becomes an empty string, so the single placeholder always
            ' receives a value.
            Cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))

            ' ExecuteScalar returns an Object, so the comparison with 0 is late-bound; any count
            ' above zero blocks generation.
            If Cmd.ExecuteScalar > 0 Then Return False

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


#End Region

#Region "Funzioni Read Write"


    ''' <summary>
    ''' Opens its own connection and transaction, passes every argument unchanged to the overload
    ''' that takes the connection and transaction, and commits only when the returned key is
    ''' positive.
    ''' </summary>
    Public Function InserisciEstrazioneLipe(ByVal Anno As Integer, ByVal Periodo As Periodo, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, ByVal PIVaContr As String, ByVal CFContr As String, ByVal FirmaContr As Boolean, ByVal CFDIchiarante As String, ByVal CodCarica As Integer, ByVal CFSocDich As String, ByVal CFIncaricato As String, ByVal ImpegnoTrasm As ImpegnoTrasmissione, ByVal DataImpegno As Integer, ByVal FirmaImpegno As Boolean, ByVal MetodoAcconto As MetodoAcconto, ByVal SubForn01 As Boolean, ByVal EventEcc01 As EventiEccezionaliLIPE, ByVal OperazStraord01 As Boolean, ByVal CreditoIvaAnnoPrec01 As Decimal, ByVal CreditiImposta01 As Decimal, ByVal AccontoDovuto01 As Decimal, ByVal DebitoIva01 As Decimal, ByVal CreditoIvaPerPrec01 As Decimal, ByVal SubForn02 As Boolean, ByVal EventEcc02 As EventiEccezionaliLIPE, ByVal OperazStraord02 As Boolean, ByVal CreditoIvaAnnoPrec02 As Decimal, ByVal CreditiImposta02 As Decimal, ByVal AccontoDovuto02 As Decimal, ByVal DebitoIva02 As Decimal, ByVal CreditoIvaPerPrec02 As Decimal, ByVal SubForn03 As Boolean, ByVal EventEcc03 As EventiEccezionaliLIPE, ByVal OperazStraord03 As Boolean, ByVal CreditoIvaAnnoPrec03 As Decimal, ByVal CreditiImposta03 As Decimal, ByVal AccontoDovuto03 As Decimal, ByVal DebitoIva03 As Decimal, ByVal CreditoIvaPerPrec03 As Decimal) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBDataTran = DBdata.BeginTransaction

            Dim Chiave As Integer = InserisciEstrazioneLipe(DBdata, DBDataTran, Anno, Periodo, ValiditaDa, ValiditaA, PIVaContr, CFContr, FirmaContr, CFDIchiarante, CodCarica, CFSocDich, CFIncaricato, ImpegnoTrasm, DataImpegno, FirmaImpegno, MetodoAcconto, SubForn01, EventEcc01, OperazStraord01, CreditoIvaAnnoPrec01, CreditiImposta01, AccontoDovuto01, DebitoIva01, CreditoIvaPerPrec01, SubForn02, EventEcc02, OperazStraord02, CreditoIvaAnnoPrec02, CreditiImposta02, AccontoDovuto02, DebitoIva02, CreditoIvaPerPrec02, SubForn03, EventEcc03, OperazStraord03, CreditoIvaAnnoPrec03, CreditiImposta03, AccontoDovuto03, DebitoIva03, CreditoIvaPerPrec03)

            ' A key of zero or less is turned into an exception, so the Catch block rolls back the
            ' transaction and the method returns -1, the same result as any other failure.
            If Chiave <= 0 Then Throw New Exception("er_InserisciEstrazioneLipe")

            DBDataTran.Commit()
            DBdata.Close()

            Return Chiave

        Catch ex As Exception
            ' Unlike the other methods, this one logs under the fixed name "PWNET" instead of
            ' Login.Utente.
            Utility.LogRecord(ex, "PWNET")
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return -1
        Finally
            ' Closes the connection on the failure path; on success it was already closed after
            ' the commit, so State is 0 and nothing more happens.
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

#End Region


End Class
