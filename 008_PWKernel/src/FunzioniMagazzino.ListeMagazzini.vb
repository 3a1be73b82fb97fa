' Reads warehouse records from the an_magazzini table for the current company and returns them as
' Magazzino lists, an ArrayList or comma-separated code strings, and checks that warehouse codes
' and associated-element settings are unique. Each query has up to three overloads. The
' parameterless one opens a connection from Login.DBAziendaString and closes it in Finally. The
' connection-only one passes Nothing as the transaction. The connection-plus-transaction one does
' the work. Rows are turned into Magazzino objects by RiempiStrutturaMagazzino, defined elsewhere
' in the partial class. Every method catches its own exceptions, logs them with Utility.LogRecord
' and returns Nothing, False or stResult.Errore instead of throwing.
#Region "Imports"

Imports System.Data.Odbc
Imports System.Web
Imports System.Drawing.Imaging
Imports Siberix.ReportWriter
Imports TelnoVan
Imports TelnoVan.Extensions
#End Region

Partial Public Class FunzioniMagazzino

#Region " Struttura date"


#End Region

#Region "Metodi specifici di questa classe"

    ''' <summary>
    ''' Returns the matching warehouses as an untyped ArrayList of RiempiStrutturaMagazzino results,
    ''' so callers must cast each item; on any error it returns Nothing, not an empty list.
    ''' </summary>
    Public Function RecuperaListaMagazzini(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal FiltroUbicazioni As TelnoVan.TelnoVan.BooleanFilter, ByVal FiltroTipoMaga As tipoMagazzino) As ArrayList

        Try

            'Dichiarazioni
            Dim arCodiciMagazzini As New ArrayList
            Dim mycomando As Odbc.OdbcCommand = Nothing
            ' Keeps rows whose DITTA is NULL, empty or equal to the logged-in company, so
            ' warehouses with no company are listed for every company, and keeps only rows whose
            ' STATO is NULL or empty.
            Dim StrSql As String = "SELECT * FROM an_magazzini WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Utility.ValidateString(Login.Azienda) & "') AND (STATO IS NULL OR STATO='')"
            ' SI_Filtro adds UBICAZIONI=1 and NO_Filtro adds UBICAZIONI=0; any other filter value
            ' adds no condition, so rows are returned whatever their UBICAZIONI value.
            Select Case FiltroUbicazioni
                Case TelnoVan.TelnoVan.BooleanFilter.SI_Filtro
                    StrSql &= " AND UBICAZIONI=1"
                Case TelnoVan.TelnoVan.BooleanFilter.NO_Filtro
                    StrSql &= " AND UBICAZIONI=0"
            End Select
            ' Only esterno ('EST') and interno ('INT') narrow the type; any other tipoMagazzino
            ' value leaves TIPOMAGAZZINO unfiltered.
            Select Case FiltroTipoMaga
                Case tipoMagazzino.esterno
                    StrSql &= " AND TIPOMAGAZZINO='EST'"
                Case tipoMagazzino.interno
                    StrSql &= " AND TIPOMAGAZZINO='INT'"
            End Select
            ' The transaction is attached only when one is given, so that the query runs inside
            ' the caller's transaction; in ADO.NET a command on a connection with a pending local
            ' transaction must carry that transaction to execute.
            If DBdataTran Is Nothing Then
                mycomando = New OdbcCommand(StrSql, DBdata)
            Else
                mycomando = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If

            ' Eseguo la query
            Dim DAMagazzino As New OdbcDataAdapter(mycomando)
            Dim dt As New DataTable
            ' Fill loads the whole result set into memory before the rows are converted, and uses
            ' the connection exactly as the caller passed it.
            DAMagazzino.Fill(dt)

            'Scorro l'elenco dei dati
            For Each riga As DataRow In dt.Rows
                arCodiciMagazzini.Add(RiempiStrutturaMagazzino(riga))
            Next riga
            Return arCodiciMagazzini
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens a dedicated connection and delegates to the transaction overload with Nothing. The
    ''' explicit Close handles the success path, and the Finally check closes the connection when an
    ''' exception skips that Close.
    ''' </summary>
    Public Function RecuperaListaMagazziniLettore(ByVal FiltroUbicazioni As TelnoVan.TelnoVan.BooleanFilter, ByVal FiltroTipoMaga As tipoMagazzino) As List(Of Magazzino)

        Dim DBdata As New Odbc.OdbcConnection
        Try
            ' Apro il db
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim lista As List(Of Magazzino) = RecuperaListaMagazziniLettore(DBdata, Nothing, FiltroUbicazioni, FiltroTipoMaga)

            DBdata.Close() 'chiudo il database

            Return lista

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
            'chiudo il database
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' RecuperaListaMagazziniLettore
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaMagazziniLettore(ByRef DBdata As Odbc.OdbcConnection, ByVal FiltroUbicazioni As TelnoVan.TelnoVan.BooleanFilter, ByVal FiltroTipoMaga As tipoMagazzino) As List(Of Magazzino)
        ' Passes Nothing as the transaction, so the query runs outside any transaction on the
        ' given connection.
        Try
            Return RecuperaListaMagazziniLettore(DBdata, Nothing, FiltroUbicazioni, FiltroTipoMaga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Same query and filters as RecuperaListaMagazzini, but it always adds LETTORE=1 and returns a
    ''' typed List(Of Magazzino). The type filter is appended before the UBICAZIONI filter, which
    ''' does not change the result.
    ''' </summary>
    Public Function RecuperaListaMagazziniLettore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal FiltroUbicazioni As TelnoVan.TelnoVan.BooleanFilter, ByVal FiltroTipoMaga As tipoMagazzino) As List(Of Magazzino)
        Try
            'Dichiarazioni
            Dim arCodiciMagazzini As New List(Of Magazzino)

            Dim data As New DataTable
            Dim mycomando As Odbc.OdbcCommand = Nothing
            Dim StrSql As String = "SELECT * FROM an_magazzini WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Utility.ValidateString(Login.Azienda) & "') AND (STATO IS NULL OR STATO='')"
            ' This condition is unconditional: warehouses without LETTORE=1 are never returned by
            ' any of the three RecuperaListaMagazziniLettore overloads.
            StrSql &= " AND LETTORE=1"
            Select Case FiltroTipoMaga
                Case tipoMagazzino.esterno
                    StrSql &= " AND TIPOMAGAZZINO='EST'"
                Case tipoMagazzino.interno
                    StrSql &= " AND TIPOMAGAZZINO='INT'"
            End Select
            Select Case FiltroUbicazioni
                Case TelnoVan.TelnoVan.BooleanFilter.SI_Filtro
                    StrSql &= " AND UBICAZIONI=1"
                Case TelnoVan.TelnoVan.BooleanFilter.NO_Filtro
                    StrSql &= " AND UBICAZIONI=0"
            End Select
            If DBdataTran Is Nothing Then
                mycomando = New OdbcCommand(StrSql, DBdata)
            Else
                mycomando = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If

            ' Eseguo la query
            Dim DAMagazzini As New OdbcDataAdapter(mycomando)

            DAMagazzini.Fill(data)

            'Scorro l'elenco dei dati
            For Each Riga As DataRow In data.Rows
                arCodiciMagazzini.Add(RiempiStrutturaMagazzino(Riga))
            Next
            Return arCodiciMagazzini
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection for the transit-warehouse query and closes it in Finally even when
    ''' the query fails.
    ''' </summary>
    Public Function RecuperaListaMagazziniConTransito() As List(Of Magazzino)

        Dim DBdata As New Odbc.OdbcConnection
        Try
            ' Apro il db
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim lista As List(Of Magazzino) = RecuperaListaMagazziniConTransito(DBdata, Nothing)

            DBdata.Close() 'chiudo il database

            Return lista

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
            'chiudo il database
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' RecuperaListaMagazziniConTransito
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaMagazziniConTransito(ByRef DBdata As Odbc.OdbcConnection) As List(Of Magazzino)
        Try
            Return RecuperaListaMagazziniConTransito(DBdata, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Selects warehouses that have a transit warehouse configured. It reads the rows through
    ''' Utility.GetIEnumerator instead of a DataAdapter.
    ''' </summary>
    Public Function RecuperaListaMagazziniConTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction) As List(Of Magazzino)
        Try
            Dim arCodiciMagazzini As New List(Of Magazzino)
            ' Under SQL comparison rules, MAGATRANSITO <> '' is not true for NULL, so rows with a
            ' NULL transit code are excluded along with empty ones.
            Dim StrSql As String = "SELECT * FROM an_magazzini WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Utility.ValidateString(Login.Azienda) & "') AND (STATO IS NULL OR STATO='') AND MAGATRANSITO <> ''"
            ' Eseguo la query
            Dim enumRighe As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBDataTran, StrSql)
            ' A Nothing enumerator is turned into an exception carrying the SQL text, so the Catch
            ' logs it and the method returns Nothing instead of an empty list.
            If enumRighe Is Nothing Then Throw New Exception("er_GetIEnumerator " & StrSql)
            While enumRighe.MoveNext()
                'riempio i campi, se necessario modificali qui
                arCodiciMagazzini.Add(RiempiStrutturaMagazzino(enumRighe.Current))
            End While
            Return arCodiciMagazzini
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens and closes its own connection around the code-list overload; the result is the same
    ''' comma-separated string or Nothing on error.
    ''' </summary>
    Public Function RecuperaElencoCodMagazzini(ByVal FiltroUbicazioni As TelnoVan.TelnoVan.BooleanFilter, ByVal FiltroTipoMaga As tipoMagazzino) As String

        Dim DBdata As New Odbc.OdbcConnection
        Try
            ' Apro il db
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim lista As String = RecuperaElencoCodMagazzini(DBdata, Nothing, FiltroUbicazioni, FiltroTipoMaga)

            DBdata.Close() 'chiudo il database

            Return lista

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
            'chiudo il database
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' recupera l'elenco dei codici magazzino separati da virgola
    ''' </summary>
    ''' <returns></returns>
    Public Function RecuperaElencoCodMagazzini(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal FiltroUbicazioni As TelnoVan.TelnoVan.BooleanFilter, ByVal FiltroTipoMaga As tipoMagazzino) As String

        ' Builds a comma-separated list of the CODICE values of the warehouses that pass the same
        ' company, status, UBICAZIONI and type filters as RecuperaListaMagazzini. No rows gives an
        ' empty string, and an error gives Nothing.
        Try
            'Dichiarazioni
            Dim elencoCodici As String = ""
            Dim mycomando As Odbc.OdbcCommand = Nothing
            Dim StrSql As String = "SELECT CODICE FROM an_magazzini WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Utility.ValidateString(Login.Azienda) & "') AND (STATO IS NULL OR STATO='')"
            Select Case FiltroUbicazioni
                Case TelnoVan.TelnoVan.BooleanFilter.SI_Filtro
                    StrSql &= " AND UBICAZIONI=1"
                Case TelnoVan.TelnoVan.BooleanFilter.NO_Filtro
                    StrSql &= " AND UBICAZIONI=0"
            End Select
            Select Case FiltroTipoMaga
                Case tipoMagazzino.esterno
                    StrSql &= " AND TIPOMAGAZZINO='EST'"
                Case tipoMagazzino.interno
                    StrSql &= " AND TIPOMAGAZZINO='INT'"
            End Select
            If DBdataTran Is Nothing Then
                mycomando = New OdbcCommand(StrSql, DBdata)
            Else
                mycomando = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If

            ' Eseguo la query
            Dim DAMagazzino As New OdbcDataAdapter(mycomando)
            Dim dt As New DataTable
            DAMagazzino.Fill(dt)

            'Scorro l'elenco dei dati
            For Each riga As DataRow In dt.Rows
                ' Each code is followed by a comma. For example, codes A1 and B2 produce "A1,B2,"
                ' before the trailing comma is removed.
                elencoCodici &= riga("CODICE") & ","
            Next
            ' TrimEnd removes all trailing commas, so "A1,B2," becomes "A1,B2". With no rows the
            ' string stays empty and the check skips the trim.
            If elencoCodici.EndsWith(",") Then elencoCodici = elencoCodici.TrimEnd(",")
            Return elencoCodici
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens the company database, delegates to the transaction overload with Nothing, and closes
    ''' the connection in Finally on both paths.
    ''' </summary>
    Public Function RecuperaMagazziniCespiti() As List(Of Magazzino)
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString

            'Apro databese aziendale
            DBdata.Open()

            Dim Magazzini As List(Of Magazzino) = RecuperaMagazziniCespiti(DBdata, Nothing)

            'chiudo il database
            DBdata.Close()

            Return Magazzini

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
            'chiudo il database
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Recupera i magazzini a locazione cespiti
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <returns>Lista dei magazzini</returns>
    ''' <remarks></remarks>
    Public Function RecuperaMagazziniCespiti(ByRef DBdata As Odbc.OdbcConnection) As List(Of Magazzino)
        Try

            Dim Risultato As List(Of Magazzino) = RecuperaMagazziniCespiti(DBdata, Nothing)

            Return Risultato
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing

        End Try
    End Function
    ''' <summary>
    ''' Lists the warehouses flagged CESPITI=1, using the shared enumerator pattern, and converts
    ''' each row with RiempiStrutturaMagazzino.
    ''' </summary>
    Public Function RecuperaMagazziniCespiti(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction) As List(Of Magazzino)
        Try

            Dim Lista As New List(Of Magazzino)
            Dim StrSql As String = ""

            ' The company and status condition comes from Utility.SQL_DittaStato instead of the
            ' inline DITTA/STATO text used by the methods above, so its exact SQL depends on that
            ' helper.
            StrSql = "SELECT * FROM " & "an_magazzini" & " WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & " AND " & "CESPITI=1"

            ' Eseguo la query
            Dim enumRighe As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, StrSql)
            ' An enumerator that cannot be obtained is raised as an exception, so the method logs
            ' it and returns Nothing instead of an empty list.
            If enumRighe Is Nothing Then Throw New Exception("er_GetIEnumerator " & StrSql)
            While enumRighe.MoveNext()

                'riempio i campi, se necessario modificali qui
                Lista.Add(RiempiStrutturaMagazzino(enumRighe.Current))

            End While

            Return Lista
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing

        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection for the DPI warehouse list and always closes it in Finally.
    ''' </summary>
    Public Function RecuperaMagazziniDPI() As List(Of Magazzino)
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString

            'Apro databese aziendale
            DBdata.Open()

            Dim Magazzini As List(Of Magazzino) = RecuperaMagazziniDPI(DBdata, Nothing)

            'chiudo il database
            DBdata.Close()

            Return Magazzini

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
            'chiudo il database
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Recupera i magazzini a locazione DPI
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <returns>Lista dei magazzini</returns>
    ''' <remarks></remarks>
    Public Function RecuperaMagazziniDPI(ByRef DBdata As Odbc.OdbcConnection) As List(Of Magazzino)
        Try

            Dim Risultato As List(Of Magazzino) = RecuperaMagazziniDPI(DBdata, Nothing)

            Return Risultato
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing

        End Try
    End Function
    ''' <summary>
    ''' Same pattern as RecuperaMagazziniCespiti, but it selects warehouses with DPI=1.
    ''' </summary>
    Public Function RecuperaMagazziniDPI(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction) As List(Of Magazzino)
        Try

            Dim Lista As New List(Of Magazzino)
            Dim StrSql As String = ""

            StrSql = "SELECT * FROM " & "an_magazzini" & " WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & " AND " & "DPI=1"

            ' Eseguo la query
            Dim enumRighe As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, StrSql)
            If enumRighe Is Nothing Then Throw New Exception("er_GetIEnumerator " & StrSql)
            While enumRighe.MoveNext()

                'riempio i campi, se necessario modificali qui
                Lista.Add(RiempiStrutturaMagazzino(enumRighe.Current))

            End While

            Return Lista
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing

        End Try
    End Function


    ''' <summary>
    ''' Wraps the DPI code list in a self-managed connection; it returns Nothing on error.
    ''' </summary>
    Public Function RecuperaCodiceMagazziniDPI() As String

        Dim DBdata As New Odbc.OdbcConnection
        Try
            ' Apro il db
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim lista As String = RecuperaCodiceMagazziniDPI(DBdata, Nothing)

            DBdata.Close() 'chiudo il database

            Return lista

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
            'chiudo il database
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera i codici dei magazzini a locazione DPI
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaCodiceMagazziniDPI(ByRef DBdata As Odbc.OdbcConnection) As String
        Try
            Return RecuperaCodiceMagazziniDPI(DBdata, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Uses the same DPI=1 query as RecuperaMagazziniDPI but keeps only CODICE from each row,
    ''' concatenated with commas.
    ''' </summary>
    Public Function RecuperaCodiceMagazziniDPI(ByRef DBdata As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction) As String
        Try
            Dim StrSql As String = "SELECT * FROM " & "an_magazzini" & " WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & " AND " & "DPI=1"
            ' Eseguo la query
            Dim enumRighe As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBDataTran, StrSql)
            If enumRighe Is Nothing Then Throw New Exception("er_GetIEnumerator " & StrSql)
            Dim CodiceMagazzini As String = ""
            While enumRighe.MoveNext()
                CodiceMagazzini &= enumRighe.Current("CODICE") & ","
            End While
            ' TrimEnd drops the trailing comma without first checking for it, so codes D1 and D2
            ' give "D1,D2" and no rows gives an empty string.
            Return CodiceMagazzini.TrimEnd(",")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Opens a connection, checks that the code is unique, closes the connection, and returns False
    ''' if anything fails.
    ''' </summary>
    Public Function ControllaUnivocitaCodiceMagazzino(ByVal Codice As String) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Try
            ' Apro il db
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim esito As Boolean = ControllaUnivocitaCodiceMagazzino(DBdata, Codice)

            DBdata.Close() 'chiudo il database

            Return esito

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' An error also yields False, the same value returned when the code already exists, so
            ' callers cannot tell the two cases apart.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' controlla se il codice non sia già esistente
    ''' </summary>
    ''' <param name="Codice"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ControllaUnivocitaCodiceMagazzino(ByRef DBdata As Odbc.OdbcConnection, ByVal Codice As String) As Boolean
        Try
            Dim mycomando As Odbc.OdbcCommand
            Dim StrSql As String
            ' The count covers the whole table with no DITTA or STATO condition, so a code used by
            ' another company or by a row with a STATO value also counts as taken. A Nothing code
            ' is compared as an empty string.
            StrSql = "SELECT COUNT(*) FROM an_magazzini WHERE CODICE='" & Utility.ValidateString(If(Codice, "")) & "'"
            mycomando = New OdbcCommand(StrSql, DBdata)
            Dim Cont As Object = mycomando.ExecuteScalar()
            ' ExecuteScalar returns an Object, and the comparison with 0 relies on late-bound
            ' conversion. A count of 1 or more means the code exists and gives False, and 0 gives
            ' True.
            If Cont > 0 Then

                Return False
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Controlla che il TipoElemento e il CodiceElemento non siano già stati configurati per un magazzino di transito
    ''' </summary>
    ''' <returns>0 Non univoco,1 Univoco,2 Errore</returns>
    Public Function ControllaImpostazioneUnivocaDepositoEsterno(ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal MagazziniOriImpegno As String, Optional ByVal Codice As String = "") As TelnoVan.TelnoVan.stResult

        ' The connection string is set in the constructor. Finally closes the connection if the
        ' delegated check threw before the explicit Close ran.
        Dim DBData As New Odbc.OdbcConnection(Login.DBAziendaString)
        Try
            'Apro databese aziendale
            DBData.Open()

            Dim Risultato As TelnoVan.TelnoVan.stResult = ControllaImpostazioneUnivocaDepositoEsterno(DBData, Nothing, TipoElemento, CodiceElemento, MagazziniOriImpegno, Codice)

            DBData.Close()
            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Errore
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Controlla che il TipoElemento e il CodiceElemento non siano già stati configurati per un magazzino di transito
    ''' </summary>
    ''' <returns>0 Non univoco,1 Univoco,2 Errore</returns>
    Public Function ControllaImpostazioneUnivocaDepositoEsterno(ByRef DBData As Odbc.OdbcConnection, ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal MagazziniOriImpegno As String, Optional ByVal Codice As String = "") As TelnoVan.TelnoVan.stResult
        Try
            ' Runs the full check with Nothing as the transaction on the caller's connection.
            Return ControllaImpostazioneUnivocaDepositoEsterno(DBData, Nothing, TipoElemento, CodiceElemento, MagazziniOriImpegno, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Errore
        End Try
    End Function

    ''' <summary>
    ''' Controlla che il TipoElemento e il CodiceElemento non siano già stati configurati per un magazzino di transito
    ''' </summary>
    ''' <returns>0 Non univoco,1 Univoco,2 Errore</returns>
    Public Function ControllaImpostazioneUnivocaDepositoEsterno(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal MagazziniOriImpegno As String, Optional ByVal Codice As String = "") As TelnoVan.TelnoVan.stResult
        Try
            ' When both the element type and the element code are empty, the method returns Ok
            ' without querying, because there is no association to compare.
            If TipoElemento.IsEmpty AndAlso CodiceElemento.IsEmpty Then Return TelnoVan.TelnoVan.stResult.Ok

            ' This first count finds warehouses whose MAGATRANSITO equals Codice, that is, whether
            ' the warehouse being checked is itself the transit warehouse of another record.
            Dim StrSQL As String = "SELECT COUNT(*) FROM an_magazzini WHERE " & Utility.SQL_DittaStato(True, True, "DITTA") & " AND MAGATRANSITO = '" & Utility.ValidateString(Codice) & "'"
            Dim MyCmd = New OdbcCommand(StrSQL, DBData, DBDataTran)
            ' AndAlso runs the count only when Codice is non-empty. A warehouse that serves as
            ' another one's transit warehouse is accepted as Ok, and the duplicate search below is
            ' skipped.
            If If(Codice, "").IsNotEmpty AndAlso MyCmd.ExecuteScalar > 0 Then Return TelnoVan.TelnoVan.stResult.Ok
            ' The second count finds other warehouses with the same associated element type and
            ' code. It leaves out warehouses that are transit warehouses of some record (the NOT
            ' IN subquery) and leaves out Codice itself when one is given. It counts only
            ' warehouses that share at least one origin-commitment warehouse with
            ' MagazziniOriImpegno.
            StrSQL = "SELECT COUNT(*) FROM an_magazzini WHERE " & Utility.SQL_DittaStato(True, True, "DITTA") & " AND TIPOELEMENTOASSOCIATO ='" & Utility.ValidateString(If(TipoElemento, "")) & "'" &
                " AND CODICEELEMENTOASSOCIATO ='" & Utility.ValidateString(If(CodiceElemento, "")) & "'" & " AND CODICE NOT IN (" &
                "SELECT MAGATRANSITO FROM an_magazzini WHERE " & Utility.SQL_DittaStato(True, True, "DITTA") & " AND MAGATRANSITO <> ''" &
                ")" & If(If(Codice, "").IsNotEmpty, " AND CODICE <> '" & Utility.ValidateString(If(Codice, "")) & "'", "") &
                " AND (" & MagazziniOriImpegno.Split(","c).Select(Function(m) "CONCAT(',', MAGAZZINIORIIMPEGNO, ',') LIKE '%," & Utility.ValidateString(If(m, "")) & ",%'").ToList().Concat(" OR ") & ")"
            MyCmd = New OdbcCommand(StrSQL, DBData, DBDataTran)
            ' Any matching row means the element is already configured elsewhere and gives No;
            ' zero matches give Ok. Exceptions from either query are logged and give Errore.
            Return If(MyCmd.ExecuteScalar > 0, TelnoVan.TelnoVan.stResult.No, TelnoVan.TelnoVan.stResult.Ok)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Errore
        End Try
    End Function

#End Region

End Class
