' Works with the extra fields configured for a document type: it checks that the required ones are
' present in an HTTP request, turns request values into a hashtable, builds and fills the set of
' required keys, and reads stored values for a saved document. Each operation has three overloads:
' one opens its own connection from Login.DBAziendaString, one takes an open connection with no
' transaction, and the last does the work inside an optional transaction, so calls always flow
' inward. Every worker gets the field list from RecuperaListaConfPAggDoc. Request items are named
' "pa_" & Campo & "_" & Ordine, and hashtable keys are Campo trimmed and upper-cased.
Imports System.Data.Odbc
Imports System.IO
Imports System.IO.Path
Imports TelnoVan.TelnoVan
Imports System.Web

Partial Public Class FunzioniDocumentale


#Region "PAggDoc"

    ''' <summary>
    ''' Opens a private connection, runs the check through the worker overload with no transaction,
    ''' and closes the connection again. On any exception it logs and returns
    ''' "er_ControllaPAggObbligatori" instead of throwing.
    ''' </summary>
    Public Function ControllaPAggObbligatori(ByVal TipoDoc As String, ByVal Request As HttpRequest) As String
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' The result is assigned to the function name rather than returned, so the explicit
            ' Close on the next line still runs on the success path.
            ControllaPAggObbligatori = ControllaPAggObbligatori(DBData, Nothing, TipoDoc, Request)

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return "er_ControllaPAggObbligatori"
        Finally
            ' ConnectionState.Closed is zero, so any other state converts to True here and the
            ' connection is closed even if the call above threw.
            If DBData.State Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's already open connection and leaves it open; only the transaction argument
    ''' is filled in as Nothing.
    ''' </summary>
    Public Function ControllaPAggObbligatori(ByRef DBData As OdbcConnection, ByVal TipoDoc As String, ByVal Request As HttpRequest) As String
        Try
            Return ControllaPAggObbligatori(DBData, Nothing, TipoDoc, Request)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return "er_ControllaPAggObbligatori"
        End Try
    End Function
    ''' <summary>
    ''' Returns "" when every required field is present and valid, "at_" &amp; Campo for the first
    ''' one that is not (in list order), or "er_ControllaPAggObbligatori" when the configuration
    ''' cannot be read or anything throws. The last argument passed to RecuperaListaConfPAggDoc is
    ''' False here, while the CreaHashPAggDocObbl worker passes True.
    ''' </summary>
    Public Function ControllaPAggObbligatori(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal TipoDoc As String, ByVal Request As HttpRequest) As String
        Try
            Dim ListaConf As ArrayList = Me.RecuperaListaConfPAggDoc(DBData, DBDataTran, TipoDoc, False)
            If ListaConf Is Nothing Then
                ' Throwing hands a Nothing list to the Catch below, so the caller sees the error
                ' string rather than an empty success.
                Throw New Exception("er_RecuperaListaConfPAggDoc_" & TipoDoc)
            ElseIf ListaConf.Count = 0 Then
                ' A document type with no configured fields has nothing required, so it passes the
                ' check.
                Return ""
            End If

            Dim ValBol As Boolean = False
            For Each ConfigPAggDoc As ConfigPAggDoc In ListaConf
                With ConfigPAggDoc
                    ' Optional fields are never checked, whatever their value.
                    If Not .Obbligatorio Then Continue For

                    Select Case .TipologiaCampo
                        Case TelnoVan.TelnoVan.TipologiaCampo.CheckBox
                            ' A missing item counts as "" and fails. Any other value must parse as
                            ' a Boolean, which accepts only "True" or "False" in any letter case.
                            ' For example "on" or "1" returns "at_" & Campo. ValBol only receives
                            ' the parse result and is not read afterwards.
                            If If(Request.Item("pa_" & .Campo & "_" & .Ordine), "").Trim = "" OrElse Not Boolean.TryParse(If(Request.Item("pa_" & .Campo & "_" & .Ordine), "").Trim(), ValBol) Then
                                Return "at_" & .Campo
                            End If
                        Case TelnoVan.TelnoVan.TipologiaCampo.Data
                            ' A date field passes only when Utility.IsDate accepts the trimmed
                            ' text. Blank or absent input is handed to IsDate as "".
                            If Not Utility.IsDate(If(Request.Item("pa_" & .Campo & "_" & .Ordine), "").Trim()) Then
                                Return "at_" & .Campo
                            End If
                        ' These types are only checked for non-blank text, not for format. Any
                        ' field type missing from this Select passes even when it is marked
                        ' required.
                        Case TelnoVan.TelnoVan.TipologiaCampo.ComboBox, TelnoVan.TelnoVan.TipologiaCampo.Numero, TelnoVan.TelnoVan.TipologiaCampo.Valuta, TelnoVan.TelnoVan.TipologiaCampo.Telefono, TelnoVan.TelnoVan.TipologiaCampo.URL, TelnoVan.TelnoVan.TipologiaCampo.Email, TelnoVan.TelnoVan.TipologiaCampo.Wiki, TelnoVan.TelnoVan.TipologiaCampo.CodFiscale, TelnoVan.TelnoVan.TipologiaCampo.PartitaIVA
                            If If(Request.Item("pa_" & .Campo & "_" & .Ordine), "").Trim = "" Then
                                Return "at_" & .Campo
                            End If
                    End Select
                End With
            Next
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return "er_ControllaPAggObbligatori"
        End Try
    End Function

    ''' <summary>
    ''' Builds the request hashtable on a private connection. It returns Nothing on any failure, so
    ''' callers must tell Nothing apart from an empty table.
    ''' </summary>
    Public Function CreaHashPAggDoc(ByVal TipoDoc As String, ByVal Request As HttpRequest) As Hashtable
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            CreaHashPAggDoc = CreaHashPAggDoc(DBData, Nothing, TipoDoc, Request)

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Same as the previous overload, but it uses the caller's open connection and does not close
    ''' it.
    ''' </summary>
    Public Function CreaHashPAggDoc(ByRef DBData As OdbcConnection, ByVal TipoDoc As String, ByVal Request As HttpRequest) As Hashtable
        Try
            Return CreaHashPAggDoc(DBData, Nothing, TipoDoc, Request)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Maps each configured field to its normalised request value. It returns an empty table for a
    ''' type with no fields, and Nothing on error.
    ''' </summary>
    Public Function CreaHashPAggDoc(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal TipoDoc As String, ByVal Request As HttpRequest) As Hashtable
        Try
            Dim Returnhash As New Hashtable

            Dim ListaConf As ArrayList = Me.RecuperaListaConfPAggDoc(DBData, DBDataTran, TipoDoc, False)
            If ListaConf Is Nothing Then
                Throw New Exception("er_RecuperaListaConfPAggDoc_" & TipoDoc)
            ElseIf ListaConf.Count = 0 Then
                Return Returnhash
            End If

            Dim Value As String = ""
            For Each ConfigPAggDoc As ConfigPAggDoc In ListaConf
                With ConfigPAggDoc
                    ' Keys are compared after trimming and upper-casing, so if two entries share a
                    ' Campo apart from case or spaces, only the first in the list is stored. A
                    ' Nothing Campo becomes the key "".
                    If Not Returnhash.ContainsKey(If(.Campo, "").Trim.ToUpper) Then
                        ' A field absent from the request is treated as "" rather than Nothing.
                        Value = If(Request.Item("pa_" & .Campo & "_" & .Ordine), "").Trim()
                        Select Case .TipologiaCampo
                            Case TelnoVan.TelnoVan.TipologiaCampo.CheckBox
                                'Devo riconvertire in 1 oppure 0
                                Value = Utility.Convert_BooleanToInt(Boolean.Parse(Value))
                            Case TelnoVan.TelnoVan.TipologiaCampo.Numero
                                ' Decimal.Parse and ToString use the current culture, and the
                                ' comma is then swapped for a dot. For example, "3,14159265" under
                                ' an Italian culture becomes 3.141593 and is stored as "3.141593".
                                ' An empty value is kept as an empty string.
                                If Value <> "" Then Value = Math.Round(Decimal.Parse(Value), 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                            Case TelnoVan.TelnoVan.TipologiaCampo.URL
                                ' The URL text is replaced by whatever Utility.ValidateString
                                ' returns for the UrlWebSite match type.
                                Value = Utility.ValidateString(Value, TelnoVan.TelnoVan.MatchType.UrlWebSite)
                        End Select
                        ' Types not handled by the Select, such as dates, e-mails and combo
                        ' values, are stored as the trimmed request text.
                        Returnhash.Add(If(.Campo, "").Trim.ToUpper, Value)
                    End If
                End With
            Next

            Return Returnhash
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds the required-key template on a private connection. It returns Nothing on any failure.
    ''' </summary>
    Public Function CreaHashPAggDocObbl(ByVal TipoDoc As String) As Hashtable
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            CreaHashPAggDocObbl = CreaHashPAggDocObbl(DBData, Nothing, TipoDoc)

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Delegates with no transaction, using the caller's connection without closing it.
    ''' </summary>
    Public Function CreaHashPAggDocObbl(ByRef DBData As OdbcConnection, ByVal TipoDoc As String) As Hashtable
        Try
            Return CreaHashPAggDocObbl(DBData, Nothing, TipoDoc)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Passes True as the last argument to RecuperaListaConfPAggDoc and keeps only the keys: each
    ''' distinct trimmed, upper-cased Campo maps to Nothing. The caller fills in the values later,
    ''' as ValorizzaHashPAggDocObbl does.
    ''' </summary>
    Public Function CreaHashPAggDocObbl(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal TipoDoc As String) As Hashtable
        Try
            Dim Returnhash As New Hashtable

            Dim ListaConf As ArrayList = Me.RecuperaListaConfPAggDoc(DBData, DBDataTran, TipoDoc, True)
            If ListaConf Is Nothing Then
                Throw New Exception("er_RecuperaListaConfPAggDoc_" & TipoDoc)
            ElseIf ListaConf.Count = 0 Then
                Return Returnhash
            End If

            Dim Value As String = ""
            For Each ConfigPAggDoc As ConfigPAggDoc In ListaConf
                With ConfigPAggDoc
                    ' The duplicate check matters because Hashtable.Add throws on a repeated key.
                    ' Without it, two entries that normalise to the same name would make the
                    ' method return Nothing.
                    If Not Returnhash.ContainsKey(If(.Campo, "").Trim.ToUpper) Then
                        Returnhash.Add(If(.Campo, "").Trim.ToUpper, Nothing)
                    End If
                End With
            Next


            Return Returnhash
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens a private connection and delegates, passing every value through in the same order.
    ''' Note that DataUltimoProtocollo is a String while the other date values are Integers.
    ''' </summary>
    Public Function ValorizzaHashPAggDocObbl(ByVal TipoDoc As String, ByVal PeriodoDa As Integer, ByVal PeriodoA As Integer, ByVal AnnoFiscale As Integer, ByVal IdSdi As String, _
                                                ByVal Ragione As String, ByVal Nome As String, ByVal Cognome As String, ByVal CodiceFiscale As String, ByVal PartitaIva As String, ByVal DataChiusura As Integer, ByVal RagionePA As String, ByVal PrimoProtocollo As String, ByVal DataPrimoProtocollo As Integer, ByVal UltimoProtocollo As String, ByVal DataUltimoProtocollo As String) As Hashtable
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ValorizzaHashPAggDocObbl = ValorizzaHashPAggDocObbl(DBData, Nothing, TipoDoc, PeriodoDa, PeriodoA, AnnoFiscale, IdSdi, Ragione, Nome, Cognome, CodiceFiscale, PartitaIva, DataChiusura, RagionePA, PrimoProtocollo, DataPrimoProtocollo, UltimoProtocollo, DataUltimoProtocollo)

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        Finally
            If DBData.State Then DBData.Close()
        End Try

    End Function
    ''' <summary>
    ''' Delegates with a Nothing transaction and leaves the caller's connection open.
    ''' </summary>
    Public Function ValorizzaHashPAggDocObbl(ByRef DBData As OdbcConnection, ByVal TipoDoc As String, ByVal PeriodoDa As Integer, ByVal PeriodoA As Integer, ByVal AnnoFiscale As Integer, ByVal IdSdi As String, _
                                                ByVal Ragione As String, ByVal Nome As String, ByVal Cognome As String, ByVal CodiceFiscale As String, ByVal PartitaIva As String, ByVal DataChiusura As Integer, ByVal RagionePA As String, ByVal PrimoProtocollo As String, ByVal DataPrimoProtocollo As Integer, ByVal UltimoProtocollo As String, ByVal DataUltimoProtocollo As String) As Hashtable
        Try
            Return ValorizzaHashPAggDocObbl(DBData, Nothing, TipoDoc, PeriodoDa, PeriodoA, AnnoFiscale, IdSdi, Ragione, Nome, Cognome, CodiceFiscale, PartitaIva, DataChiusura, RagionePA, PrimoProtocollo, DataPrimoProtocollo, UltimoProtocollo, DataUltimoProtocollo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Works in two phases. First, every key in the required template that matches a known name is
    ''' filled with its argument, even when that argument is empty. Second, each known name still
    ''' absent is added only if its value passes a sanity test. Template keys not in the list are
    ''' dropped.
    ''' </summary>
    Public Function ValorizzaHashPAggDocObbl(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal TipoDoc As String, ByVal PeriodoDa As Integer, ByVal PeriodoA As Integer, ByVal AnnoFiscale As Integer, ByVal IdSdi As String, _
                                                ByVal Ragione As String, ByVal Nome As String, ByVal Cognome As String, ByVal CodiceFiscale As String, ByVal PartitaIva As String, ByVal DataChiusura As Integer, ByVal RagionePA As String, ByVal PrimoProtocollo As String, ByVal DataPrimoProtocollo As Integer, ByVal UltimoProtocollo As String, ByVal DataUltimoProtocollo As String) As Hashtable
        Try
            ' If the template comes back as Nothing, the Count test below throws, and the method
            ' returns Nothing through the Catch.
            Dim HashDef As Hashtable = CreaHashPAggDocObbl(DBData, DBDataTran, TipoDoc)
            Dim HashNew As New Hashtable
            If HashDef.Count > 0 Then
                ' Template keys are already upper-case, so Campo.ToUpper matches these labels, and
                ' each entry is added under that same upper-case key.
                For Each Campo As String In HashDef.Keys
                    Select Case Campo.ToUpper
                        Case "PERIODODA"
                            ' Phase one stores the raw argument with no test. For example, a
                            ' required PERIODODA gets the value 0 even if 0 is not a valid date.
                            HashNew.Add(Campo, PeriodoDa)
                        Case "PERIODOA"
                            HashNew.Add(Campo, PeriodoA)
                        Case "ANNOFISCALE"
                            HashNew.Add(Campo, AnnoFiscale)
                        Case "IDSDI"
                            HashNew.Add(Campo, IdSdi)
                        Case "RAGIONE"
                            HashNew.Add(Campo, Ragione)
                        Case "NOME"
                            HashNew.Add(Campo, Nome)
                        Case "COGNOME"
                            HashNew.Add(Campo, Cognome)
                        Case "CODICEFISCALE"
                            HashNew.Add(Campo, CodiceFiscale)
                        Case "PARTITAIVA"
                            HashNew.Add(Campo, PartitaIva)
                        Case "DATACHIUSURA"
                            HashNew.Add(Campo, DataChiusura)
                        Case "RAGIONEPA"
                            HashNew.Add(Campo, RagionePA)
                        Case "PRIMOPROTOCOLLO"
                            HashNew.Add(Campo, PrimoProtocollo)
                        Case "DATAPRIMOPROTOCOLLO"
                            HashNew.Add(Campo, DataPrimoProtocollo)
                        Case "ULTIMOPROTOCOLLO"
                            HashNew.Add(Campo, UltimoProtocollo)
                        Case "DATAULTIMOPROTOCOLLO"
                            HashNew.Add(Campo, DataUltimoProtocollo)
                    End Select
                Next
            End If

            ' Phase two: optional values are included only when meaningful. Integer dates must
            ' pass Utility.IsDate, the fiscal year must pass Utility.IsYear, and strings must be
            ' non-blank after trimming. If the template held only NOME, then NOME is stored even
            ' when Nothing, while RAGIONE is added only if it has text.
            If Not HashNew.ContainsKey("PERIODODA") Then
                If Utility.IsDate(PeriodoDa) Then HashNew.Add("PERIODODA", PeriodoDa)
            End If

            If Not HashNew.ContainsKey("PERIODOA") Then
                If Utility.IsDate(PeriodoA) Then HashNew.Add("PERIODOA", PeriodoA)
            End If

            If Not HashNew.ContainsKey("ANNOFISCALE") Then
                If Utility.IsYear(AnnoFiscale) Then HashNew.Add("ANNOFISCALE", AnnoFiscale)
            End If

            If Not HashNew.ContainsKey("IDSDI") Then
                ' The test trims, but the untrimmed original string is what gets stored.
                If If(IdSdi, "").Trim() <> "" Then HashNew.Add("IDSDI", IdSdi)
            End If

            If Not HashNew.ContainsKey("RAGIONE") Then
                If If(Ragione, "").Trim() <> "" Then HashNew.Add("RAGIONE", Ragione)
            End If

            If Not HashNew.ContainsKey("NOME") Then
                If If(Nome, "").Trim() <> "" Then HashNew.Add("NOME", Nome)
            End If

            If Not HashNew.ContainsKey("COGNOME") Then
                If If(Cognome, "").Trim() <> "" Then HashNew.Add("COGNOME", Cognome)
            End If

            If Not HashNew.ContainsKey("CODICEFISCALE") Then
                If If(CodiceFiscale, "").Trim() <> "" Then HashNew.Add("CODICEFISCALE", CodiceFiscale)
            End If

            If Not HashNew.ContainsKey("PARTITAIVA") Then
                If If(PartitaIva, "").Trim() <> "" Then HashNew.Add("PARTITAIVA", PartitaIva)
            End If

            If Not HashNew.ContainsKey("DATACHIUSURA") Then
                If Utility.IsDate(DataChiusura) Then HashNew.Add("DATACHIUSURA", DataChiusura)
            End If

            If Not HashNew.ContainsKey("RAGIONEPA") Then
                If If(RagionePA, "").Trim() <> "" Then HashNew.Add("RAGIONEPA", RagionePA)
            End If

            If Not HashNew.ContainsKey("PRIMOPROTOCOLLO") Then
                If If(PrimoProtocollo, "").Trim() <> "" Then HashNew.Add("PRIMOPROTOCOLLO", PrimoProtocollo)
            End If

            If Not HashNew.ContainsKey("DATAPRIMOPROTOCOLLO") Then
                If Utility.IsDate(DataPrimoProtocollo) Then HashNew.Add("DATAPRIMOPROTOCOLLO", DataPrimoProtocollo)
            End If

            If Not HashNew.ContainsKey("ULTIMOPROTOCOLLO") Then
                If If(UltimoProtocollo, "").Trim() <> "" Then HashNew.Add("ULTIMOPROTOCOLLO", UltimoProtocollo)
            End If

            If Not HashNew.ContainsKey("DATAULTIMOPROTOCOLLO") Then
                ' DataUltimoProtocollo reaches Utility.IsDate as a String, while the earlier date
                ' checks pass Integers.
                If Utility.IsDate(DataUltimoProtocollo) Then HashNew.Add("DATAULTIMOPROTOCOLLO", DataUltimoProtocollo)
            End If

            Return HashNew
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the stored field values for one saved document on a private connection. It returns
    ''' Nothing on any failure.
    ''' </summary>
    Public Function RecuperaHashPAggDoc(ByVal CodiceDocumento As Integer, ByVal TipoDoc As String) As Hashtable
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            RecuperaHashPAggDoc = RecuperaHashPAggDoc(DBData, Nothing, CodiceDocumento, TipoDoc)

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Delegates with no transaction, on the caller's connection, which stays open.
    ''' </summary>
    Public Function RecuperaHashPAggDoc(ByRef DBData As OdbcConnection, ByVal CodiceDocumento As Integer, ByVal TipoDoc As String) As Hashtable
        Try
            Return RecuperaHashPAggDoc(DBData, Nothing, CodiceDocumento, TipoDoc)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads the configuration for TipoDoc and then hands it to the list-based overload. Returnhash
    ''' here only serves the empty-configuration case.
    ''' </summary>
    Public Function RecuperaHashPAggDoc(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceDocumento As Integer, ByVal TipoDoc As String) As Hashtable
        Try
            Dim Returnhash As New Hashtable
            Dim ListaConf As ArrayList = Me.RecuperaListaConfPAggDoc(DBData, DBDataTran, TipoDoc, False)
            If ListaConf Is Nothing Then
                Throw New Exception("er_RecuperaListaConfPAggDoc_" & TipoDoc)
            ElseIf ListaConf.Count = 0 Then
                Return Returnhash
            End If

            Return RecuperaHashPAggDoc(DBData, DBDataTran, ListaConf, CodiceDocumento, TipoDoc)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Takes a configuration list the caller has already loaded, so one list can be reused for
    ''' several documents. A Nothing list throws on Count, and the method then returns Nothing.
    ''' </summary>
    Public Function RecuperaHashPAggDoc(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ListaConf As ArrayList, ByVal CodiceDocumento As Integer, ByVal TipoDoc As String) As Hashtable
        Try
            Dim Returnhash As New Hashtable

            If ListaConf.Count = 0 Then
                Return Returnhash
            End If

            ' Loads the table of stored values for CodiceDocumento. The field values are read from
            ' its columns below.
            Dim TabFiltri As DataTable = Me.RecuperaDBTableFiltriRicercaDocumento(DBData, DBDataTran, CodiceDocumento)
            If TabFiltri Is Nothing Then
                ' A missing table is turned into an exception, so the method returns Nothing
                ' rather than an empty hashtable.
                Throw New Exception("er_RecuperaDBTableFiltriRicercaDocumento_" & CodiceDocumento)
            End If

            For Each ConfigPAggDoc As ConfigPAggDoc In ListaConf
                With ConfigPAggDoc
                    If Not Returnhash.ContainsKey(If(.Campo, "").Trim.ToUpper) Then
                        ' Only the first row is read. A field is left out of the result when the
                        ' table has no rows or no column with that name, so callers should test
                        ' ContainsKey instead of expecting every configured field.
                        If Not TabFiltri.Rows Is Nothing AndAlso TabFiltri.Rows.Count > 0 AndAlso TabFiltri.Columns.Contains(.Campo) Then
                            ' The raw database value is stored as is, so it may be DBNull.Value
                            ' and is not converted the way CreaHashPAggDoc converts request
                            ' values.
                            Returnhash.Add(If(.Campo, "").Trim.ToUpper, TabFiltri.Rows(0).Item(.Campo))
                        End If
                    End If
                End With
            Next

            Return Returnhash
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

#End Region

End Class
