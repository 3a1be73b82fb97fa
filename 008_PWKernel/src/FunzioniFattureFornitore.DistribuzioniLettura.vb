Imports System.Data.Odbc
Imports System.Text.RegularExpressions
Imports System.Collections.Generic
Imports Ionic.Zip
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Math
Imports System.Text.RegularExpressions.Regex
Imports System.Web.HttpUtility
Imports PWKernel.FunzioniFatture

Partial Public Class FunzioniFattureFornitore

#Region "Distribuzione costi girobolla aggiuntivi ordinari"

    ''' <summary>
    ''' Convenience overload with no transaction. Any failure is logged and returns Nothing, so
    ''' callers must treat Nothing (error) differently from an empty list (no rows).
    ''' </summary>
    Public Function RecuperaListaDistribuzioni(ByRef DBData As OdbcConnection, KFattOri As Integer, KRigaOri As Integer,
                                               KFattDest As Integer, KRigaDest As Integer,
                                               Optional FiltraStato As Boolean = False, Optional Stato As String = "") As List(Of CostoDistribuito)
        Try
            Return RecuperaListaDistribuzioni(DBData, Nothing, KFattOri, KRigaOri, KFattDest, KRigaDest, FiltraStato, Stato)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera la lista delle distribuzioni filtrate per stato
    ''' </summary>
    ''' <returns></returns>
    Public Function RecuperaListaDistribuzioni(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, KFattOri As Integer, KRigaOri As Integer,
                                               KFattDest As Integer, KRigaDest As Integer,
                                               Optional FiltraStato As Boolean = False, Optional Stato As String = "") As List(Of CostoDistribuito)
        ' Rows with a null or empty DITTA are shared and match every company. The company code and
        ' the state are concatenated into the SQL text, so their single quotes are doubled first.
        Try
            'Recupero i registri
            Dim sSQL As String = "SELECT * FROM dt_fatfor_redcost " &
                    "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & (Login.Azienda & "").Replace("'", "''") & "') "

            ' With no state filter, or a blank state, only rows with no STATO are returned. A
            ' non-blank Stato returns only rows with exactly that trimmed value and never the
            ' unstated ones.
            If FiltraStato = False OrElse (FiltraStato AndAlso (Stato Is Nothing OrElse Stato.Trim() = "")) Then
                sSQL &= " AND (STATO IS NULL OR STATO = '') "
            Else
                sSQL &= " AND STATO = '" & Stato.Trim().Replace("'", "''") & "'"
            End If

            ' Each key filter applies only when its value is above zero. A value of 0 or less
            ' leaves that column unfiltered, so all zeros returns every distribution visible to
            ' the company.
            If KFattOri > 0 Then
                sSQL &= " AND KFATTORI = " & KFattOri
            End If
            If KRigaOri > 0 Then
                sSQL &= " AND KRIGAORI = " & KRigaOri
            End If
            If KFattDest > 0 Then
                sSQL &= " AND KFATTDEST = " & KFattDest
            End If
            If KRigaDest > 0 Then
                sSQL &= " AND KRIGADEST = " & KRigaDest
            End If
            ' DBDataTran may be Nothing here, as passed by the overload without a transaction.
            Dim i As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, sSQL)

            ' A Nothing enumerator becomes an exception carrying the SQL text. The Catch below
            ' logs the query, and the caller gets Nothing.
            If i Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & sSQL)
            End If

            Dim Risultato As New List(Of CostoDistribuito)

            While i.MoveNext
                ' The builder reads the row the enumerator currently points at, so it must run
                ' after MoveNext and before the next call.
                Risultato.Add(RiempiStrutturaCostoDistribuito(i))
            End While

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera una lista raggruppata per fatture origine delle righe della fattura attualmente caricata nel form
    ''' raggruppate per metodo, colonna destinazione e azienda, per la quale è stato fatto un riparto di costi
    ''' L'agrupation-key type è: IDFatturaOrigine_IDMetodoRiparto_ColonnaDestinazione
    ''' </summary>
    ''' <returns></returns>
    Public Function RecuperaHashFattureMetodoValoreSourceDistribuzione(KFattDest As Integer, KRigaDest As Integer) As Dictionary(Of String, CostoDistribuito)
        ' This overload owns its connection. It opens it from the company connection string, and
        ' the Finally closes it even when the query fails.
        Dim DBData As OdbcConnection = New OdbcConnection()

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Risultato As Dictionary(Of String, CostoDistribuito) = RecuperaHashFattureMetodoValoreSourceDistribuzione(DBData, Nothing,
                                                                                       KFattDest, KRigaDest)
            DBData.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Covers the path where the query throws before the explicit Close above.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera una lista raggruppata per fatture origine delle righe della fattura attualmente caricata nel form
    ''' raggruppate per metodo, colonna destinazione e azienda, per la quale è stato fatto un riparto di costi
    ''' L'agrupation-key type è: IDFatturaOrigine_IDMetodoRiparto_ColonnaDestinazione
    ''' </summary>
    ''' <returns></returns>
    Public Function RecuperaHashFattureMetodoValoreSourceDistribuzione(ByRef DBData As OdbcConnection, KFattDest As Integer, KRigaDest As Integer) As Dictionary(Of String, CostoDistribuito)
        Try

            Return RecuperaHashFattureMetodoValoreSourceDistribuzione(DBData, Nothing,
                                                                                       KFattDest, KRigaDest)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera una lista raggruppata per fatture origine delle righe della fattura attualmente caricata nel form
    ''' raggruppate per metodo, colonna destinazione e azienda, per la quale è stato fatto un riparto di costi
    ''' L'agrupation-key type è: IDFatturaOrigine_IDMetodoRiparto_ColonnaDestinazione
    ''' </summary>
    ''' <returns></returns>
    Public Function RecuperaHashFattureMetodoValoreSourceDistribuzione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, KFattDest As Integer, KRigaDest As Integer) As Dictionary(Of String, CostoDistribuito)
        Try
            ' SUM yields NULL when every VALORE in a group is NULL, and COALESCE turns that into 0
            ' so Valore is never assigned DBNull. Only rows with no STATO are summed, and with
            ' KFattDest 0 the totals span every destination invoice.
            Dim sSQL As String = "SELECT KFATTORI, METODO, COLONNADEST, COALESCE(SUM(VALORE), 0) AS VATOT FROM dt_fatfor_redcost " &
                "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') "

            If KFattDest > 0 Then
                sSQL &= " AND KFATTDEST = " & KFattDest
            End If
            If KRigaDest > 0 Then
                sSQL &= " AND KRIGADEST = " & KRigaDest
            End If

            ' The grouping makes each KFATTORI, METODO, COLONNADEST triple appear once. The
            ' Dictionary.Add below relies on this, since Add throws on a duplicate key.
            sSQL &= " GROUP BY KFATTORI, METODO, COLONNADEST"

            Dim DBCmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DBCmd = New OdbcCommand(sSQL, DBData)
            Else
                DBCmd = New OdbcCommand(sSQL, DBData, DBDataTran)
            End If
            ' ODBC binds ? placeholders by position and ignores the parameter name. This must stay
            ' the only ? in the text, or parameters must be added in placeholder order. A Nothing
            ' company is sent as "", which then matches only shared rows.
            DBCmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim DBDataAdapter As New OdbcDataAdapter(DBCmd)
            Dim DBDataTable As New DataTable

            DBDataAdapter.Fill(DBDataTable)

            Dim i As IEnumerator = DBDataTable.Rows.GetEnumerator()
            Dim Risultato As New Dictionary(Of String, CostoDistribuito)

            While i.MoveNext
                ' The key joins the three values with underscores, e.g. origin invoice 15, method
                ' 2, column 4 gives "15_2_4", so lookups must build the key the same way. Only
                ' these four fields of the item are filled from the row.
                Risultato.Add(i.Current("KFATTORI") & "_" &
                              i.Current("METODO") & "_" &
                              i.Current("COLONNADEST"),
                              New CostoDistribuito With {
                                                .KFattOri = i.Current("KFATTORI"),
                                                .Valore = i.Current("VATOT"),
                                                .Metodo = i.Current("METODO"),
                                                .Colonna = i.Current("COLONNADEST")
                                                })
            End While
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Cache dei valori ripartiti di ogni riga della fattura DEST
    ''' </summary>
    ''' <returns></returns>
    Public Function RecuperaHashRigheValoreTargetDistribuzione(KFattDest As Integer) As Hashtable
        Dim DBData As OdbcConnection = New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Risultato As Hashtable = RecuperaHashRigheValoreTargetDistribuzione(DBData, Nothing, KFattDest)

            DBData.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Cache dei valori ripartiti di ogni riga della fattura DEST
    ''' </summary>
    ''' <returns></returns>
    Public Function RecuperaHashRigheValoreTargetDistribuzione(ByRef DBData As OdbcConnection, KFattDest As Integer) As Hashtable
        Try

            Return RecuperaHashRigheValoreTargetDistribuzione(DBData, Nothing, KFattDest)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Cache dei valori ripartiti di ogni riga della fattura DEST
    ''' </summary>
    ''' <returns></returns>
    Public Function RecuperaHashRigheValoreTargetDistribuzione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, KFattDest As Integer) As Hashtable
        Try
            Dim sSQL As String = "SELECT KRIGADEST, COALESCE(SUM(VALORE), 0) AS VATOT FROM dt_fatfor_redcost " &
                    "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') "

            ' With KFattDest 0 the sums cover every destination invoice, so lines with the same
            ' KRIGADEST from different invoices fall into one total.
            If KFattDest > 0 Then
                sSQL &= " AND KFATTDEST = " & KFattDest
            End If
            sSQL &= " GROUP BY KRIGADEST"

            Dim DBCmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DBCmd = New OdbcCommand(sSQL, DBData)
            Else
                DBCmd = New OdbcCommand(sSQL, DBData, DBDataTran)
            End If
            DBCmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))

            Dim DBDataAdapter As New OdbcDataAdapter(DBCmd)
            Dim DBDataTable As New DataTable

            DBDataAdapter.Fill(DBDataTable)

            Dim i As IEnumerator = DBDataTable.Rows.GetEnumerator()
            Dim Risultato As New Hashtable

            While i.MoveNext
                ' The key is the raw boxed KRIGADEST value, so a lookup must use the same .NET
                ' type the driver returns. A boxed Integer and a boxed Long holding the same
                ' number are different Hashtable keys.
                Risultato.Add(i.Current("KRIGADEST"),
                              i.Current("VATOT"))
            End While
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera l'hash con il valore suddiviso 
    ''' per una fattura origine e per la coppia riga origine/riga dest
    ''' </summary>
    ''' <returns></returns>
    Public Function RecuperaHashFattureValoreTargetDistribuzione(KFattOri As Integer, KRigaOri As Integer) As Hashtable
        Dim DBData As OdbcConnection = New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Risultato As Hashtable = RecuperaHashFattureValoreTargetDistribuzione(DBData, Nothing, KFattOri, KRigaOri)

            DBData.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera l'hash con il valore suddiviso 
    ''' per una fattura origine e per la coppia riga origine/riga dest
    ''' </summary>
    ''' <returns></returns>
    Public Function RecuperaHashFattureValoreTargetDistribuzione(ByRef DBData As OdbcConnection, KFattOri As Integer, KRigaOri As Integer) As Hashtable
        Try

            Return RecuperaHashFattureValoreTargetDistribuzione(DBData, Nothing, KFattOri, KRigaOri)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera l'hash con il valore suddiviso 
    ''' per una fattura origine e per la coppia riga origine/riga dest
    ''' </summary>
    ''' <returns></returns>
    Public Function RecuperaHashFattureValoreTargetDistribuzione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, KFattOri As Integer, KRigaOri As Integer) As Hashtable
        Try
            ' Gives one total per destination invoice that received cost from the given origin
            ' invoice and line. A 0 for either argument widens the scope to all origin invoices or
            ' lines.
            Dim sSQL As String = "SELECT KFATTDEST, COALESCE(SUM(VALORE), 0) AS VATOT FROM dt_fatfor_redcost " &
                    "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') "

            If KFattOri > 0 Then
                sSQL &= " AND KFATTORI = " & KFattOri
            End If
            If KRigaOri > 0 Then
                sSQL &= " AND KRIGAORI = " & KRigaOri
            End If
            sSQL &= " GROUP BY KFATTDEST"

            Dim DBCmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DBCmd = New OdbcCommand(sSQL, DBData)
            Else
                DBCmd = New OdbcCommand(sSQL, DBData, DBDataTran)
            End If
            DBCmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))

            Dim DBDataAdapter As New OdbcDataAdapter(DBCmd)
            Dim DBDataTable As New DataTable

            DBDataAdapter.Fill(DBDataTable)

            Dim i As IEnumerator = DBDataTable.Rows.GetEnumerator()
            Dim Risultato As New Hashtable

            While i.MoveNext
                ' The same key-type rule applies: the key is the raw KFATTDEST value as returned
                ' by the driver.
                Risultato.Add(i.Current("KFATTDEST"),
                              i.Current("VATOT"))
            End While
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Cache delle distribuzioni riga/riga di una fattura origine se indicato oppure
    ''' dell'intero documento caricato
    ''' Chiave: IDRIGADEST_IDMETODO_IDCOLONNA
    ''' </summary>
    ''' <returns></returns>
    Public Function RecuperaHashRigheMetodoValoreTargetDistribuzione(KFattOri As Integer, KRigaOri As Integer, KFattDest As Integer) As Dictionary(Of String, CostoDistribuito)
        Dim DBData As OdbcConnection = New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Risultato As Dictionary(Of String, CostoDistribuito) = RecuperaHashRigheMetodoValoreTargetDistribuzione(DBData, Nothing, KFattOri, KRigaOri, KFattDest)

            DBData.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Cache delle distribuzioni riga/riga di una fattura origine se indicato oppure
    ''' dell'intero documento caricato
    ''' Chiave: IDRIGADEST_IDMETODO_IDCOLONNA
    ''' </summary>
    ''' <returns></returns>
    Public Function RecuperaHashRigheMetodoValoreTargetDistribuzione(ByRef DBData As OdbcConnection, KFattOri As Integer, KRigaOri As Integer, KFattDest As Integer) As Dictionary(Of String, CostoDistribuito)
        Try

            Return RecuperaHashRigheMetodoValoreTargetDistribuzione(DBData, Nothing, KFattOri, KRigaOri, KFattDest)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Cache delle distribuzioni riga/riga di una fattura origine se indicato oppure
    ''' dell'intero documento caricato
    ''' Chiave: IDRIGADEST_IDMETODO_IDCOLONNA
    ''' </summary>
    ''' <returns></returns>
    Public Function RecuperaHashRigheMetodoValoreTargetDistribuzione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, KFattOri As Integer, KRigaOri As Integer, KFattDest As Integer) As Dictionary(Of String, CostoDistribuito)
        Try
            Dim sSQL As String = "SELECT KRIGADEST, METODO, COLONNADEST, COALESCE(SUM(VALORE), 0) AS VATOT FROM dt_fatfor_redcost " &
                    "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') "

            If KFattOri > 0 Then
                sSQL &= " AND KFATTORI = " & KFattOri
            End If
            If KRigaOri > 0 Then
                sSQL &= " AND KRIGAORI = " & KRigaOri
            End If
            If KFattDest > 0 Then
                sSQL &= " AND KFATTDEST = " & KFattDest
            End If

            sSQL &= " GROUP BY KRIGADEST, METODO, COLONNADEST"

            Dim DBCmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DBCmd = New OdbcCommand(sSQL, DBData)
            Else
                DBCmd = New OdbcCommand(sSQL, DBData, DBDataTran)
            End If
            DBCmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim DBDataAdapter As New OdbcDataAdapter(DBCmd)
            Dim DBDataTable As New DataTable

            DBDataAdapter.Fill(DBDataTable)

            Dim i As IEnumerator = DBDataTable.Rows.GetEnumerator()
            Dim Risultato As New Dictionary(Of String, CostoDistribuito)

            While i.MoveNext
                Risultato.Add(i.Current("KRIGADEST") & "_" &
                              i.Current("METODO") & "_" &
                              i.Current("COLONNADEST"),
                              New CostoDistribuito With {
                                                .KRigaDest = i.Current("KRIGADEST"),
                                                .Valore = i.Current("VATOT"),
                                                .Metodo = i.Current("METODO"),
                                                .Colonna = i.Current("COLONNADEST")
                                                })
            End While
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Controlla se la distribuzione indicata è presente nella tabella della banca dati
    ''' </summary>
    ''' <param name="KFattOri">Fattura origine del costo, 0 = non filtrare per ID fattura</param>
    ''' <param name="KRigaOri">Riga origine del costo, 0 = non filtrare per ID riga</param>
    ''' <param name="KFattDest">Fattura destinazione del costo, 0 = non filtrare per ID fattura</param>
    ''' <param name="KRigaDest">Riga destinazione del costo, 0 = non filtrare per ID riga</param>
    ''' <returns></returns>
    Public Function ControllaPresenzaDistribuzione(KFattOri As Integer, KRigaOri As Integer, KFattDest As Integer, KRigaDest As Integer) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Risultato As Boolean = ControllaPresenzaDistribuzione(DBData, Nothing, KFattOri, KRigaOri, KFattDest, KRigaDest)

            DBData.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' A failure to open the connection or run the query returns False, the same result as
            ' finding no distribution.
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Controlla se la distribuzione indicata è presente nella tabella della banca dati
    ''' </summary>
    ''' <param name="KFattOri">Fattura origine del costo, 0 = non filtrare per ID fattura</param>
    ''' <param name="KRigaOri">Riga origine del costo, 0 = non filtrare per ID riga</param>
    ''' <param name="KFattDest">Fattura destinazione del costo, 0 = non filtrare per ID fattura</param>
    ''' <param name="KRigaDest">Riga destinazione del costo, 0 = non filtrare per ID riga</param>
    ''' <returns></returns>
    Public Function ControllaPresenzaDistribuzione(ByRef DBData As OdbcConnection, KFattOri As Integer, KRigaOri As Integer, KFattDest As Integer, KRigaDest As Integer) As Boolean
        Try

            Return ControllaPresenzaDistribuzione(DBData, Nothing, KFattOri, KRigaOri, KFattDest, KRigaDest)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Controlla se la distribuzione indicata è presente nella tabella della banca dati
    ''' </summary>
    ''' <param name="KFattOri">Fattura origine del costo, 0 = non filtrare per ID fattura</param>
    ''' <param name="KRigaOri">Riga origine del costo, 0 = non filtrare per ID riga</param>
    ''' <param name="KFattDest">Fattura destinazione del costo, 0 = non filtrare per ID fattura</param>
    ''' <param name="KRigaDest">Riga destinazione del costo, 0 = non filtrare per ID riga</param>
    ''' <returns></returns>
    Public Function ControllaPresenzaDistribuzione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, KFattOri As Integer, KRigaOri As Integer, Optional KFattDest As Integer = 0, Optional KRigaDest As Integer = 0) As Boolean
        Try
            ' Only rows with no STATO are counted, so distributions with any state set are
            ' reported as absent.
            Dim sSQL As String = "SELECT COUNT(*) FROM dt_fatfor_redcost " &
                "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') "

            'Recupero i registri
            If KFattOri > 0 Then
                sSQL &= " AND KFATTORI = " & KFattOri
            End If
            If KRigaOri > 0 Then
                sSQL &= " AND KRIGAORI = " & KRigaOri
            End If
            If KFattDest > 0 Then
                sSQL &= " AND KFATTDEST = " & KFattDest
            End If
            If KRigaDest > 0 Then
                sSQL &= " AND KRIGADEST = " & KRigaDest
            End If

            Dim DBCmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DBCmd = New OdbcCommand(sSQL, DBData)
            Else
                DBCmd = New OdbcCommand(sSQL, DBData, DBDataTran)
            End If
            DBCmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))

            ' COUNT(*) always returns exactly one row, so ExecuteScalar yields a number here. That
            ' Object result is compared late-bound with 0.
            Return DBCmd.ExecuteScalar > 0
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Recupera i dati di testa di una distribuzione
    ''' </summary>
    ''' <param name="KDistribuzione">Distribuzione del costo</param>
    ''' <returns></returns>
    Public Function RecuperaDatiDistribuzione(KDistribuzione As Integer) As Distribuzione
        ' Opens and closes its own connection like the other overloads. Nothing on any failure.
        Dim DBData As OdbcConnection = New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Risultato As Distribuzione = RecuperaDatiDistribuzione(DBData, Nothing, KDistribuzione)

            DBData.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera i dati di testa di una distribuzione
    ''' </summary>
    ''' <param name="KDistribuzione">Distribuzione del costo</param>
    ''' <returns></returns>
    Public Function RecuperaDatiDistribuzione(ByRef DBData As OdbcConnection, KDistribuzione As Integer) As Distribuzione
        Try

            Return RecuperaDatiDistribuzione(DBData, Nothing, KDistribuzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

End Class
