' Stores and looks up supplementary data for supplier electronic invoices: it resolves where a
' document's file can be read, counts tokens already recorded, inserts invoice lines, payment due
' dates and VAT breakdown records, marks lines as registered, and deletes lines and due dates.
' Most operations come as a pair: a short overload that opens its own connection from
' Login.DBAziendaString, begins a transaction, calls the overload taking connection and
' transaction, then commits or rolls back and closes. The transactional overloads can be chained
' inside a caller's transaction so several inserts commit together. Every method logs failures
' through Utility.LogRecord with Login.Utente and reports them as False, -1 or an empty string
' instead of throwing. Company, user, program and session values all come from the shared Login
' object.
Imports System.Data.Odbc
Imports System.IO
Imports System.Collections.Specialized
Imports System.Web
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Math
Imports TelnoVan
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniFattureFornitore
#Region "Dichiarazioni strutture dati"
#End Region

#Region "Documenti"
    ''' <summary>
    ''' Returns a readable path chosen by Doc.TipoPercorso: an absolute path as it is, a relative
    ''' path prefixed with Login.RootPath and "/", a database-stored file written out to the temp
    ''' folder, or the path RecuperaFileFromPWArchivio returns. For the first two kinds a missing
    ''' file gives "" without an error, and any other TipoPercorso value also falls through to "".
    ''' </summary>
    Public Function GeneraUrlFile(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef Doc As FunzioniDocumentale.DocumentProperty) As String
        Try
            Dim FunzDoc As New FunzioniDocumentale(Login)
            Dim Url As String = ""
            Select Case Doc.TipoPercorso
                Case FunzioniDocumentale.TipoPercorso.Assoluto
                    ' Url is still "" here, so appending is the same as assigning the trimmed
                    ' path.
                    If Doc.File <> "" AndAlso File.Exists(Doc.File) Then Url &= Doc.File.ToString.Trim()
                Case FunzioniDocumentale.TipoPercorso.Relativo
                    If Doc.File <> "" AndAlso File.Exists(Login.RootPath & "/" & Doc.File) Then Url = Login.RootPath & "/" & Doc.File.ToString.Trim()
                Case FunzioniDocumentale.TipoPercorso.Database
                    Dim NomeFile As String = Doc.File
                    Dim PercorsoFile As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Temp, "GENERIC", "", "", 0, "") & NomeFile
                    ' Removes any copy left in the temp folder by an earlier call, so a returned
                    ' path always holds the file this call retrieved.
                    If File.Exists(PercorsoFile) Then File.Delete(PercorsoFile)
                    ' A False result is turned into an exception so the Catch below logs it and
                    ' the caller receives "".
                    If Not FunzDoc.RecuperaFileFromDatabase(Doc.Codice, PercorsoFile) Then Throw New Exception("er_RecuperaFileFromDatabase")
                    Url = PercorsoFile
                Case FunzioniDocumentale.TipoPercorso.PWArchivio
                    Dim FileArchivio As String = FunzDoc.RecuperaFileFromPWArchivio(DBData, DBDataTran, Doc.Codice)
                    ' A Nothing or whitespace-only path counts as failure, and the document code
                    ' is carried into the logged message.
                    If If(FileArchivio, "").Trim() = "" Then Throw New Exception("er_RecuperaFileFromPWArchivio_" & Doc.Codice)
                    Url = FileArchivio
            End Select

            Return Url
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
#End Region

#Region "Inserimento token su database da FatturaElettronica"
    ''' <summary>
    ''' Opens a connection of its own and runs without a transaction. The inner overload catches its
    ''' own errors and returns -1, so the Close below is still reached when the query fails; only an
    ''' error opening the connection lands in this Catch.
    ''' </summary>
    Public Function ControllaTokenDuplicato(ByVal token As String) As Integer
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim result As Integer = Me.ControllaTokenDuplicato(DBData, token)

            DBData.Close()

            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Passes a Nothing transaction so the core overload builds a command with no transaction
    ''' attached.
    ''' </summary>
    Public Function ControllaTokenDuplicato(ByRef DBData As OdbcConnection, ByVal token As String) As Integer
        Try
            Dim DBDataTran As OdbcTransaction = Nothing

            Return Me.ControllaTokenDuplicato(DBData, DBDataTran, token)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Counts rows in dt_fattele_suppl with this token that belong to the current company or to no
    ''' company. A Nothing token is treated as "" and trimmed before ValidateString. Result: 0 when
    ''' the token is new, a positive count when it is already stored, -1 on error, so a caller
    ''' testing for duplicates must handle -1 apart from 0.
    ''' </summary>
    Public Function ControllaTokenDuplicato(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal token As String) As Integer
        Try
            Dim Query As String = ""
            Query = "SELECT COUNT(*) "
            Query += "FROM dt_fattele_suppl "
            ' Rows whose DITTA is NULL or empty match for every company.
            Query += "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') "
            Query += "AND TOKEN = '" & Utility.ValidateString(If(token, "").Trim(), TelnoVan.TelnoVan.MatchType.Tutto) & "'"
            Dim DBCommand As OdbcCommand = Nothing
            ' In ADO.NET a command on a connection with a pending transaction must be given that
            ' transaction, so it is attached only when one was passed in.
            If DBDataTran Is Nothing Then
                DBCommand = New OdbcCommand(Query, DBData)
            Else
                DBCommand = New OdbcCommand(Query, DBData, DBDataTran)
            End If
            Dim NumToken As Integer = Integer.Parse(CStr(DBCommand.ExecuteScalar))

            Return NumToken 'eventuale 0 se Token mai inserito
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
#End Region
End Class

#Region "Inserimento fattura elettronica delle spese su database principale"
Partial Public Class FunzioniFattureFornitore

#Region "Righe fattura"
    ''' <summary>
    ''' Commits only when the transactional overload returns True; a False result is raised as an
    ''' exception so the rollback path runs. The Finally block closes the connection on every path,
    ''' including after Open or BeginTransaction fails.
    ''' </summary>
    Public Function InserisciRigaFattEle(ByVal ObjRiga As RigaFattEleSuppl) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not Me.InserisciRigaFattEle(DBData, DBDataTran, ObjRiga) Then Throw New Exception("er_InserisciRigaFattEle")

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing when the failure happened before BeginTransaction, so
            ' there is nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Builds a single INSERT literal for tm_fattele_suppl_rows. The 28 columns and the 28 values
    ''' must stay in the same order, so a new column needs a value at the same position. The licence
    ''' check runs before any SQL; failure is logged and returned as False.
    ''' </summary>
    Public Function InserisciRigaFattEle(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ObjRiga As RigaFattEleSuppl) As Boolean
        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            Dim Query As String = ""
            Query = "INSERT INTO tm_fattele_suppl_rows(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, KNOTIF, NUMLINEA, TIPOCESSIONE, PRODPEGASO, PRODRIFERIM, PRODEAN, DESCRIZIONE, NUMDDT, DATADDT, NUMORDNS, DATAORDNS, NUMORDLORO, DATAORDLORO, QUANTITA, PREZZO, IVA, NATURA, CODIVAPW, REGISTRATA) VALUES"
            ' Unlike the due-date and VAT inserts, USERINUSE here receives the session id; INUSE
            ' starts at 0 and PRGINUSE and STATO start empty.
            Query &= " (0, '" & Login.SessionID & "', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"
            ' The key is the highest CHIAVE in the table plus one, or 1 when the table is empty;
            ' with a current maximum of 41 the new row gets 42. The subquery has no DITTA filter,
            ' so keys run across all companies.
            Query &= " (SELECT COALESCE(MAX(CHIAVE)+1,1) FROM tm_fattele_suppl_rows AS NEWK),"
            ' KNotif and NumLinea are concatenated without quotes, as numeric literals.
            Query &= ObjRiga.KNotif & ","
            Query &= ObjRiga.NumLinea & ","
            Query &= "'" & Utility.ValidateString(If(ObjRiga.TipoCessione, "").Trim(), TelnoVan.TelnoVan.MatchType.Tutto) & "',"
            Query &= "'" & Utility.ValidateString(If(ObjRiga.ProdPegaso, "").Trim(), TelnoVan.TelnoVan.MatchType.Tutto) & "',"
            Query &= "'" & Utility.ValidateString(If(ObjRiga.ProdRiferim, "").Trim(), TelnoVan.TelnoVan.MatchType.Tutto) & "',"
            Query &= "'" & Utility.ValidateString(If(ObjRiga.ProdEAN, "").Trim(), TelnoVan.TelnoVan.MatchType.Tutto) & "',"
            Query &= "'" & Utility.ValidateString(If(ObjRiga.Descrizione, "").Trim(), TelnoVan.TelnoVan.MatchType.Tutto) & "',"
            Query &= "'" & Utility.ValidateString(If(ObjRiga.NumDDT, "").Trim(), TelnoVan.TelnoVan.MatchType.Tutto) & "',"
            ' Dates are written unquoted, as numbers, the same way the due-date insert writes its
            ' Integer DataScad.
            Query &= ObjRiga.DataDDT & ","
            Query &= "'" & Utility.ValidateString(If(ObjRiga.NumOrdNS, "").Trim(), TelnoVan.TelnoVan.MatchType.Tutto) & "',"
            Query &= ObjRiga.DataOrdNS & ","
            Query &= "'" & Utility.ValidateString(If(ObjRiga.NumOrdLoro, "").Trim(), TelnoVan.TelnoVan.MatchType.Tutto) & "',"
            Query &= ObjRiga.DataOrdLoro & ","
            ' A decimal comma of the current culture becomes a dot. For 1234.5678905, rounding
            ' away from zero to 6 places gives 1234.567891, which may print as "1234,567891" and
            ' becomes the SQL literal 1234.567891 after the replacement.
            Query &= Math.Round(ObjRiga.Quantita, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            ' Price and VAT use the same rounding and decimal-separator replacement as the
            ' quantity.
            Query &= Math.Round(ObjRiga.Prezzo, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Query &= Math.Round(ObjRiga.Iva, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Query &= "'" & Utility.ValidateString(If(ObjRiga.Natura, "").Trim(), TelnoVan.TelnoVan.MatchType.Tutto) & "',"
            Query &= "'" & Utility.ValidateString(If(ObjRiga.CodIvaPW, "").Trim(), TelnoVan.TelnoVan.MatchType.Tutto) & "',"
            ' Every new line starts as not registered (0); AggiornaRegistrazioneRigheFattEle
            ' changes REGISTRATA later.
            Query &= 0
            Query &= ")"
            Dim DBCommand As New OdbcCommand(Query, DBData, DBDataTran)
            ' Zero affected rows is treated as failure just like an exception.
            If DBCommand.ExecuteNonQuery <= 0 Then Throw New Exception("er_INSERT riga fattele")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The logged message carries the key list and the numeric value of the requested state.
    ''' </summary>
    Public Function AggiornaRegistrazioneRigheFattEle(ByVal Chiavi As String, ByVal Registrata As StatoReg) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not Me.AggiornaRegistrazioneRigheFattEle(DBData, DBDataTran, Chiavi, Registrata) Then Throw New Exception("er_AggiornaRegistrazioneRigheFattEle_" & Chiavi & "_" & CInt(Registrata))

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Sets REGISTRATA to the integer value of Registrata on every row of the current company whose
    ''' CHIAVE is in the comma-separated list. For "12,15" the split gives two keys, the SQL ends
    ''' with "CHIAVE IN (?,?)" and "12" and "15" are bound in that order.
    ''' </summary>
    Public Function AggiornaRegistrazioneRigheFattEle(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiavi As String, ByVal Registrata As StatoReg) As Boolean
        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            Dim Query As String = ""
            Query = "UPDATE tm_fattele_suppl_rows SET "
            Query &= "REGISTRATA = " & CInt(Registrata)
            Query &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')"
            ' A Nothing or empty Chiavi still splits into one empty element, so the command gets
            ' one placeholder bound to ""; that either matches no row or fails, and both outcomes
            ' return False.
            Dim ValoriChiave As String() = If(Chiavi, "").Trim.Split(","c)
            Dim Segnaposti As String = ""
            ' ODBC parameters are positional, so the number of "?" markers must equal the number
            ' of values added below, and the "?" name given to AddWithValue plays no part in
            ' binding.
            For i As Integer = 0 To ValoriChiave.Length - 1
                Segnaposti &= If(i = 0, "?", ",?")
            Next
            Query &= " AND CHIAVE IN (" & Segnaposti & ")"
            Dim DBCommand As New OdbcCommand(Query, DBData, DBDataTran)
            For Each ValoreChiave As String In ValoriChiave
                DBCommand.Parameters.AddWithValue("?", ValoreChiave)
            Next
            ' Success needs at least one updated row: with keys "12,99" where only 12 exists, the
            ' update still returns True.
            If DBCommand.ExecuteNonQuery <= 0 Then Throw New Exception("er_UPDATE riga fattele " & Chiavi)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Scadenze"
    ''' <summary>
    ''' Unpacks the object's fields and runs the insert in a transaction of its own.
    ''' </summary>
    Public Function InserisciScadenzaFattEle(ByVal ObjScad As ScadFattEleSuppl) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not Me.InserisciScadenzaFattEle(DBData, DBDataTran, ObjScad.KNotif, ObjScad.TipoPagamento, ObjScad.Importo, ObjScad.DataScadenza, ObjScad.TipoRata, ObjScad.Ordine, ObjScad.Nota, ObjScad.Segno) Then Throw New Exception("er_InserisciScadenzaFattEle")

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Same connection, commit and rollback pattern as the object overload, taking the due-date
    ''' values one by one.
    ''' </summary>
    Public Function InserisciScadenzaFattEle(ByVal KNotif As Integer, ByVal TipoPag As String, ByVal Importo As Decimal, ByVal DataScad As Integer, ByVal TipoRata As String, ByVal Ordine As Integer, ByVal Nota As String, ByVal Segno As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not Me.InserisciScadenzaFattEle(DBData, DBDataTran, KNotif, TipoPag, Importo, DataScad, TipoRata, Ordine, Nota, Segno) Then Throw New Exception("er_InserisciScadenzaFattEle")

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function
    ''' <summary>
    ''' Transactional variant for a caller that already holds a transaction; an inner failure is
    ''' logged there and again here before False is returned.
    ''' </summary>
    Public Function InserisciScadenzaFattEle(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ObjScad As ScadFattEleSuppl) As Boolean
        Try
            If Not Me.InserisciScadenzaFattEle(DBData, DBDataTran, ObjScad.KNotif, ObjScad.TipoPagamento, ObjScad.Importo, ObjScad.DataScadenza, ObjScad.TipoRata, ObjScad.Ordine, ObjScad.Nota, ObjScad.Segno) Then Throw New Exception("er_InserisciScadenzaFattEle")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds the INSERT for tm_fattele_suppl_scad with 17 columns and 17 values in matching order;
    ''' the new key is the table's highest CHIAVE plus one, or 1 when empty.
    ''' </summary>
    Public Function InserisciScadenzaFattEle(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KNotif As Integer, ByVal TipoPag As String, ByVal Importo As Decimal, ByVal DataScad As Integer, ByVal TipoRata As String, ByVal Ordine As Integer, ByVal Nota As String, ByVal Segno As String) As Boolean
        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            Dim Query As String = ""
            Query = "INSERT INTO tm_fattele_suppl_scad(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, KNOTIF, TIPOPAGAMENTO, IMPORTO, DATASCADENZA, TIPORATA, ORDINE, NOTA, SEGNO) VALUES"
            ' USERINUSE is left empty here, while line inserts store the session id.
            Query &= " (0, '', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"
            Query &= " (SELECT COALESCE(MAX(CHIAVE)+1,1) FROM tm_fattele_suppl_scad AS NEWK),"
            Query &= KNotif & ","
            Query &= "'" & Utility.ValidateString(If(TipoPag, "").Trim(), TelnoVan.TelnoVan.MatchType.Tutto) & "',"
            ' Rounded to 6 places away from zero, so 100.0000005 becomes 100.000001, and any
            ' decimal comma becomes a dot before it enters the SQL.
            Query &= Math.Round(Importo, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            ' DataScad and, below, Ordine are Integers and go into the SQL unquoted.
            Query &= DataScad & ","
            Query &= "'" & Utility.ValidateString(If(TipoRata, "").Trim(), TelnoVan.TelnoVan.MatchType.Tutto) & "',"
            Query &= Ordine & ","
            Query &= "'" & Utility.ValidateString(If(Nota, "").Trim(), TelnoVan.TelnoVan.MatchType.Tutto) & "',"
            ' Last value of the list, so no trailing comma before the closing parenthesis.
            Query &= "'" & Utility.ValidateString(If(Segno, "").Trim(), TelnoVan.TelnoVan.MatchType.Tutto) & "'"
            Query &= ")"
            Dim DBCommand As New OdbcCommand(Query, DBData, DBDataTran)
            If DBCommand.ExecuteNonQuery <= 0 Then Throw New Exception("er_INSERT scadenza fattele")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Suddivisione IVA"
    ''' <summary>
    ''' Runs the VAT breakdown insert in a transaction of its own and commits only on success.
    ''' </summary>
    Public Function InserisciSuddivizioneIvaFattEle(ByVal ObjSuddIva As SuddIvaFattEleSuppl) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not Me.InserisciSuddivizioneIvaFattEle(DBData, DBDataTran, ObjSuddIva) Then Throw New Exception("er_InserisciRigaFattEle")

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Builds the INSERT for tm_fattele_suppl_iva with 19 columns and 19 values that must stay in
    ''' matching order.
    ''' </summary>
    Public Function InserisciSuddivizioneIvaFattEle(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ObjSuddIva As SuddIvaFattEleSuppl) As Boolean
        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            Dim Query As String = ""
            Query = "INSERT INTO tm_fattele_suppl_iva(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, KNOTIF, ALIQUOTA, NATURA, SPESEACCESSORIE, ARROTONDAMENTO, IMPONIBILE, IMPOSTA, ESIGIBILITA, RIFNORMATIVO, CODIVAPW) VALUES"
            Query &= " (0, '', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"
            ' Each of the three tables draws its keys from its own maximum CHIAVE, so a line and a
            ' VAT record of the same invoice may receive unrelated keys.
            Query &= " (SELECT COALESCE(MAX(CHIAVE)+1,1) FROM tm_fattele_suppl_iva AS NEWK),"
            Query &= ObjSuddIva.KNotif & ","
            ' All five amounts are rounded to 6 places away from zero, which also holds for
            ' negatives: -0.0000005 becomes -0.000001.
            Query &= Math.Round(ObjSuddIva.Aliquota, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Query &= "'" & Utility.ValidateString(If(ObjSuddIva.Natura, "").Trim(), TelnoVan.TelnoVan.MatchType.Tutto) & "',"
            Query &= Math.Round(ObjSuddIva.SpeseAccessorie, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Query &= Math.Round(ObjSuddIva.Arrotondamento, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Query &= Math.Round(ObjSuddIva.Imponibile, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Query &= Math.Round(ObjSuddIva.Imposta, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Query &= "'" & Utility.ValidateString(If(ObjSuddIva.Esigibilita, "").Trim(), TelnoVan.TelnoVan.MatchType.Tutto) & "',"
            Query &= "'" & Utility.ValidateString(If(ObjSuddIva.RifNormativo, "").Trim(), TelnoVan.TelnoVan.MatchType.Tutto) & "',"
            Query &= "'" & Utility.ValidateString(If(ObjSuddIva.CodIvaPW, "").Trim(), TelnoVan.TelnoVan.MatchType.Tutto) & "'"
            Query &= ")"
            Dim DBCommand As New OdbcCommand(Query, DBData, DBDataTran)
            If DBCommand.ExecuteNonQuery <= 0 Then Throw New Exception("er_INSERT suddivisione iva")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region
End Class

#End Region

#Region "Eliminazione record"
Partial Public Class FunzioniFattureFornitore

#Region "Righe fattura"
    ''' <summary>
    ''' Deletes one invoice line in a transaction of its own; the transaction is committed only when
    ''' exactly one record went.
    ''' </summary>
    Public Function EliminaRigaFattEle(ByVal Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not Me.EliminaRigaFattEle(DBData, DBDataTran, Chiave) Then Throw New Exception("er_EliminaRigaFattEle")

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' The condition is CHIAVE alone, with no company filter. Any count other than 1 from
    ''' Utility.DeleteRecord is a failure, so a key that is already gone gives False.
    ''' </summary>
    Public Function EliminaRigaFattEle(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            Dim Condizione As New StringCollection
            Condizione.Add("CHIAVE = " & Chiave)
            If Utility.DeleteRecord(DBData, DBDataTran, "tm_fattele_suppl_rows", Condizione, True) <> 1 Then Throw New Exception("er_Utility.DeleteRecord tm_fattele_suppl_rows CHIAVE:" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every line of one notification in a transaction of its own; the logged message
    ''' carries KNotif.
    ''' </summary>
    Public Function EliminaRigheFattEle(ByVal KNotif As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not Me.EliminaRigheFattEle(DBData, DBDataTran, KNotif) Then Throw New Exception("er_EliminaRigheFattEle_" & KNotif)

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Limits the delete to the current company, or to rows with no company, and to this KNotif.
    ''' Only a negative count is an error, so a notification with no lines still returns True and
    ''' the call can be repeated.
    ''' </summary>
    Public Function EliminaRigheFattEle(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KNotif As Integer) As Boolean
        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            Dim Condizione As New StringCollection
            Condizione.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')")
            Condizione.Add("KNOTIF = " & KNotif)
            Dim NumRecord As Integer = Utility.DeleteRecord(DBData, DBDataTran, "tm_fattele_suppl_rows", Condizione, True)
            If NumRecord < 0 Then Throw New Exception("er_Utility.DeleteRecord tm_fattele_suppl_rows KNOTIF:" & KNotif)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Scadenze"
    ''' <summary>
    ''' Deletes one due date in a transaction of its own; the logged message carries the key.
    ''' </summary>
    Public Function EliminaScadenzaFattEle(ByVal Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not Me.EliminaScadenzaFattEle(DBData, DBDataTran, Chiave) Then Throw New Exception("er_EliminaScadenzaFattEle_" & Chiave)

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Like the single-line delete: the condition is CHIAVE alone, and only exactly one deleted
    ''' record counts as success.
    ''' </summary>
    Public Function EliminaScadenzaFattEle(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            Dim Condizione As New StringCollection
            Condizione.Add("CHIAVE = " & Chiave)
            If Utility.DeleteRecord(DBData, DBDataTran, "tm_fattele_suppl_scad", Condizione, True) <> 1 Then Throw New Exception("er_Utility.DeleteRecord tm_fattele_suppl_scad CHIAVE:" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes all due dates of one notification through the transactional overload, committing
    ''' only when it returns True; the logged message carries KNotif.
    ''' </summary>
    Public Function EliminaScadenzeFattEle(ByVal KNotif As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not Me.EliminaScadenzeFattEle(DBData, DBDataTran, KNotif) Then Throw New Exception("er_EliminaScadenzeFattEle_" & KNotif)

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
#End Region

End Class
#End Region
