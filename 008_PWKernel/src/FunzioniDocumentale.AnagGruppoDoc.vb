' Reads and maintains document-group master records in an_gruppidoc, reads group combinations from
' dt_gruppidoc, and works out which groups a set of authorised document types opens. Most
' operations come as a pair or trio of overloads: a convenience one that opens its own connection
' from Login.DBAziendaString (and, for writes, its own transaction that is committed on success
' and rolled back on failure), and a worker one that takes an open connection and an optional
' transaction, so callers can chain several steps in one transaction. Failures are logged with
' Utility.LogRecord under Login.Utente and reported by the return value (Nothing, False, -1 or an
' empty string) instead of being thrown. Insert and update statements stamp PWDATA, PWUTENTE and
' PWPROGRAMMA from the server clock and the Login state.
Imports System.Data.Odbc

Partial Public Class FunzioniDocumentale
    'REGION DESCRIZIONE: Gruppi documenti 
    'REGION MODIFICATA: 03/4/2020

#Region "AnagGruppoDoc"
    ''' <summary>
    ''' Reads the group with the given code. With DBDataTran Nothing the command runs on the bare
    ''' connection; otherwise the transaction must belong to DBData. When no row matches, the result
    ''' is a default-constructed AnagGruppoDoc rather than Nothing; Nothing comes back only after an
    ''' exception.
    ''' </summary>
    Public Function RecuperaAnagGruppoDoc(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String) As AnagGruppoDoc
        Try
            Dim Sql As String = "SELECT * FROM an_gruppidoc WHERE CODICE=?"
            Dim CMD As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                CMD = New OdbcCommand(Sql, DBData)
            Else
                CMD = New OdbcCommand(Sql, DBData, DBDataTran)

            End If
            ' ODBC placeholders are positional, so only the order of Add calls binds values to the
            ' ? marks and the parameter name is not matched. A Nothing code is sent as an empty
            ' string.
            CMD.Parameters.AddWithValue("@CODICE", If(Codice, ""))
            Dim DAT As OdbcDataAdapter
            DAT = New OdbcDataAdapter(CMD)
            Dim TABELLA As New DataTable
            DAT.Fill(TABELLA)
            Dim Riga As IEnumerator(Of DataRow)
            Riga = CType(TABELLA.Rows.GetEnumerator, IEnumerator(Of DataRow))
            Dim TmpAnagGruppoDoc As New AnagGruppoDoc()
            While (Riga.MoveNext)
                ' Each row overwrites the previous result, so if several rows share the code, the
                ' last one read is returned.
                TmpAnagGruppoDoc = RiempiStrutturaAnagGruppoDoc(Riga)
            End While
            Return TmpAnagGruppoDoc
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns how many groups already use this code, or -1 on failure, so a result of 0 means the
    ''' code is not present yet. The connection is closed both in the normal path and in Finally, so
    ''' it is released even when the inner call throws.
    ''' </summary>
    Public Function ControllaPerInserimentoAnagrafica(ByVal Codice As String) As Integer
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Assigning to the function name sets the return value without leaving the method,
            ' which lets Close run afterwards.
            ControllaPerInserimentoAnagrafica = ControllaPerInserimentoAnagrafica(DBData, Nothing, Codice)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ControllaPerInserimentoAnagrafica = -1
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same count on a caller-owned connection, run with no transaction.
    ''' </summary>
    Public Function ControllaPerInserimentoAnagrafica(ByRef DBData As OdbcConnection, ByVal Codice As String) As Integer
        Try
            ControllaPerInserimentoAnagrafica = ControllaPerInserimentoAnagrafica(DBData, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ControllaPerInserimentoAnagrafica = -1
        End Try
    End Function

    ''' <summary>
    ''' COUNT(*) always yields one row, so ExecuteScalar gives the count directly; for example, two
    ''' rows with code "A1" give 2.
    ''' </summary>
    Public Function ControllaPerInserimentoAnagrafica(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String) As Integer
        Try
            Dim Sql As String = "SELECT COUNT(*) FROM an_gruppidoc WHERE CODICE=?"
            Dim CMD As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                CMD = New OdbcCommand(Sql, DBData)
            Else
                CMD = New OdbcCommand(Sql, DBData, DBDataTran)
            End If
            CMD.Parameters.AddWithValue("@CODICE", If(Codice, ""))
            Dim RetVal As Integer = CInt(CMD.ExecuteScalar)
            Return RetVal
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Wraps the insert in its own transaction. A False from the worker is turned into an exception
    ''' so that the Catch block does the rollback, and True is returned only after Commit succeeds.
    ''' </summary>
    Public Function InserisciAnagGruppoDoc(ByVal Codice As String, ByVal Descrizione As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If Not InserisciAnagGruppoDoc(DBData, DBDataTran, Codice, Descrizione) Then Throw New Exception("er_InserisciAnagGruppoDoc")
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, in which case there
            ' is nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new group with INUSE 0, empty lock fields, DITTA from Login.Azienda and STATO
    ''' empty, the same value Ripristina restores. Code and description go into the SQL text after
    ''' Utility.ValidateString. It neither commits nor rolls back; the caller owns the transaction.
    ''' </summary>
    Public Function InserisciAnagGruppoDoc(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String) As Boolean
        Try
            Dim Sql As String = "INSERT INTO an_gruppidoc (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICE,DESCRIZIONE)"
            Sql += " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
            Sql += "'" & Utility.ValidateString(If(Codice, ""), TelnoVan.TelnoVan.MatchType.Numeric) & "',"
            Sql += "'" & Utility.ValidateString(If(Descrizione, ""), TelnoVan.TelnoVan.MatchType.Numeric) & "'"
            Sql += ")"
            ' Unlike the read methods, the transaction is passed to the command whether or not it
            ' is Nothing.
            Dim CMD As OdbcCommand = New OdbcCommand(Sql, DBData, DBDataTran)
            ' Anything other than exactly one affected row is treated as a failure and reported as
            ' False.
            If Not CMD.ExecuteNonQuery = 1 Then Throw New Exception("er_InserisciAnagGruppoDoc")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same connection-and-transaction pattern as the insert; the exception text carries the code
    ''' so the log shows which record failed.
    ''' </summary>
    Public Function ModificaAnagGruppoDoc(ByVal Codice As String, ByVal Descrizione As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If Not ModificaAnagGruppoDoc(DBData, DBDataTran, Codice, Descrizione) Then Throw New Exception("er_ModificaAnagGruppoDoc_" & Codice)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites only the description and the audit stamp of the row with the given code. Both
    ''' values are trimmed before validation. Exactly one row must change, so both a missing code (0
    ''' rows) and duplicated codes (2 or more rows) return False.
    ''' </summary>
    Public Function ModificaAnagGruppoDoc(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String) As Boolean
        Try
            Dim Sql As String = "UPDATE an_gruppidoc SET"
            Sql += " PWDATA=CURRENT_TIMESTAMP,"
            Sql += " PWUTENTE='" & Login.Utente & "',"
            Sql += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Sql += " DESCRIZIONE='" & Utility.ValidateString((If(Descrizione, "")).Trim, TelnoVan.TelnoVan.MatchType.Numeric) & "'"
            Sql += " WHERE CODICE='" & Utility.ValidateString((If(Codice, "")).Trim, TelnoVan.TelnoVan.MatchType.Numeric) & "'"
            Dim CMD As OdbcCommand = New OdbcCommand(Sql, DBData, DBDataTran)
            If Not CMD.ExecuteNonQuery = 1 Then Throw New Exception("er_ModificaAnagGruppoDoc_" & Codice)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Marks a group as cancelled inside its own transaction. With no As clause the function is
    ''' typed Object, but it returns only True or False.
    ''' </summary>
    Public Function AnnullaAnagGruppoDoc(ByVal Codice As String)
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If Not AnnullaAnagGruppoDoc(DBData, DBDataTran, Codice) Then Throw New Exception("er_AnnullaAnagGruppoDoc_" & Codice)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Delegates to Utility.SetFlag, asking it to write "A" into STATO for rows matching the single
    ''' CODICE condition. Any result of 0 or less is a failure; unlike the update, more than one
    ''' affected row is accepted.
    ''' </summary>
    Public Function AnnullaAnagGruppoDoc(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String)
        Try
            Dim Condizioni As New Specialized.StringCollection
            Condizioni.Add("CODICE='" & Utility.ValidateString(If(Codice, ""), TelnoVan.TelnoVan.MatchType.Numeric) & "'")
            If Utility.SetFlag(DBData, DBDataTran, "an_gruppidoc", "A", "STATO", Condizioni) <= 0 Then Throw New Exception("er_AnnullaAnagGruppoDoc_" & Codice)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Restores a cancelled group inside its own transaction, mirroring AnnullaAnagGruppoDoc.
    ''' </summary>
    Public Function RipristinaAnagGruppoDoc(ByVal Codice As String)
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If Not RipristinaAnagGruppoDoc(DBData, DBDataTran, Codice) Then Throw New Exception("er_RipristinaAnagGruppoDoc_" & Codice)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes an empty STATO through Utility.SetFlag, the same value a freshly inserted row gets,
    ''' undoing the "A" set by AnnullaAnagGruppoDoc.
    ''' </summary>
    Public Function RipristinaAnagGruppoDoc(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String)
        Try
            Dim Condizioni As New Specialized.StringCollection
            Condizioni.Add("CODICE='" & Utility.ValidateString(If(Codice, ""), TelnoVan.TelnoVan.MatchType.Numeric) & "'")
            If Utility.SetFlag(DBData, DBDataTran, "an_gruppidoc", "", "STATO", Condizioni) <= 0 Then Throw New Exception("er_RipristinaAnagGruppoDoc_" & Codice)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes a group inside its own transaction and rolls back if the worker reports failure.
    ''' </summary>
    Public Function EliminaAnagGruppoDoc(ByVal Codice As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If Not EliminaAnagGruppoDoc(DBData, DBDataTran, Codice) Then Throw New Exception("er_EliminaAnagGruppoDoc_" & Codice)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Removes the matching rows through Utility.DeleteRecord; the last argument is passed as True.
    ''' Zero or fewer affected rows count as a failure.
    ''' </summary>
    Public Function EliminaAnagGruppoDoc(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String) As Boolean
        Try
            Dim Condizioni As New Specialized.StringCollection
            Condizioni.Add("CODICE='" & Utility.ValidateString(If(Codice, ""), TelnoVan.TelnoVan.MatchType.Numeric) & "'")
            If Utility.DeleteRecord(DBData, DBDataTran, "an_gruppidoc", Condizioni, True) <= 0 Then Throw New Exception("er_EliminaAnagGruppoDoc_" & Codice)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Gruppo documenti"

    ''' <summary>
    ''' Copies the current row of the enumerator into a GruppoDoc, so the caller must already have
    ''' called MoveNext. A missing column or a value that cannot be converted to its property type
    ''' is logged, and the method then returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturaGruppoDoc(ByVal RigheDati As IEnumerator(Of DataRow)) As GruppoDoc
        Try
            RiempiStrutturaGruppoDoc = New GruppoDoc With {
                .Chiave = RigheDati.Current.Item("CHIAVE"),
                .Gruppo1 = RigheDati.Current.Item("GRUPPO1"),
                .Gruppo2 = RigheDati.Current.Item("GRUPPO2"),
                .Gruppo3 = RigheDati.Current.Item("GRUPPO3"),
                .DescGruppo1 = RigheDati.Current.Item("DESCGRUPPO1"),
                .DescGruppo2 = RigheDati.Current.Item("DESCGRUPPO2"),
                .DescGruppo3 = RigheDati.Current.Item("DESCGRUPPO3"),
                .ListaTipiDoc = RigheDati.Current.Item("TIPIDOC")
                }
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection, reads the combination with that key and closes the connection
    ''' in every path.
    ''' </summary>
    Public Function RecuperaGruppoDoc(ByVal Chiave As Integer) As GruppoDoc
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaGruppoDoc = RecuperaGruppoDoc(DBData, Nothing, Chiave)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same read on a caller-owned connection, with no transaction.
    ''' </summary>
    Public Function RecuperaGruppoDoc(ByRef DBData As OdbcConnection, ByVal Chiave As Integer) As GruppoDoc
        Try
            RecuperaGruppoDoc = RecuperaGruppoDoc(DBData, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The Integer key is concatenated as a number, for example 42 gives "WHERE CHIAVE=42". When no
    ''' row matches, an empty GruppoDoc is returned. If the last row fails to map, its Nothing
    ''' becomes the result.
    ''' </summary>
    Public Function RecuperaGruppoDoc(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As GruppoDoc
        Try
            Dim Sql As String = "SELECT * FROM dt_gruppidoc WHERE CHIAVE=" & Chiave
            Dim CMD As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                CMD = New OdbcCommand(Sql, DBData)
            Else
                CMD = New OdbcCommand(Sql, DBData, DBDataTran)
            End If
            Dim DAT As OdbcDataAdapter
            DAT = New OdbcDataAdapter(CMD)
            Dim TABELLA As New DataTable
            DAT.Fill(TABELLA)
            Dim Riga As IEnumerator(Of DataRow)
            Riga = CType(TABELLA.Rows.GetEnumerator, IEnumerator(Of DataRow))
            Dim TmpGruppoDoc As New GruppoDoc
            While (Riga.MoveNext)
                TmpGruppoDoc = RiempiStrutturaGruppoDoc(Riga)
            End While
            Return TmpGruppoDoc
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection for the authorised-group lookup and returns an empty string on
    ''' any failure.
    ''' </summary>
    Public Function RecuperaGruppiAutorizzati(ByVal ListaDocAutorizzati As String) As String
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaGruppiAutorizzati = RecuperaGruppiAutorizzati(DBData, Nothing, ListaDocAutorizzati)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same lookup on a caller-owned connection, with no transaction.
    ''' </summary>
    Public Function RecuperaGruppiAutorizzati(ByRef DBData As OdbcConnection, ListaDocAutorizzati As String) As String
        Try
            RecuperaGruppiAutorizzati = RecuperaGruppiAutorizzati(DBData, Nothing, ListaDocAutorizzati)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the comma-separated codes of the groups in vl_gruppidoc (GRUPPO='true') whose
    ''' comma-separated TIPIDOC shares at least one type with ListaDocAutorizzati, each code listed
    ''' once and in read order. Example: G1 with "FA,NC", G2 with "DDT" and G3 with "BO,FA", checked
    ''' against "FA,BO": G1 matches on FA, G2 never matches, and G3 matches on BO and then skips FA
    ''' as a duplicate, giving "G1,G3".
    ''' </summary>
    Public Function RecuperaGruppiAutorizzati(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ListaDocAutorizzati As String) As String
        Try
            Dim ListaGruppiAutorizzati As String = ""
            Dim Str As String = "Select CODICE,TIPIDOC from vl_gruppidoc WHERE GRUPPO='true'"
            Dim CMD As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                CMD = New OdbcCommand(Str, DBData)
            Else
                CMD = New OdbcCommand(Str, DBData, DBDataTran)
            End If
            Dim DAT As New OdbcDataAdapter(CMD)
            Dim TABELLA As New DataTable
            DAT.Fill(TABELLA)
            Dim Riga As IEnumerator(Of DataRow)
            Riga = CType(TABELLA.Rows.GetEnumerator, IEnumerator(Of DataRow))
            While (Riga.MoveNext)
                ' TIPIDOC is split on commas without trimming, so " FA" does not match "FA".
                Dim ElementiListaTipiDoc() As String = Riga.Current("TIPIDOC").ToString.Split(",")
                For Each DocTMP As String In ElementiListaTipiDoc
                    ' Surrounding both the authorised list and the candidate with commas forces
                    ' whole-element matches: "F" looks for ",F," in ",FA,BO," and fails, while
                    ' "BO" finds ",BO,". Empty elements from doubled or trailing commas are
                    ' skipped.
                    If DocTMP <> "" AndAlso ("," & ListaDocAutorizzati & ",").Contains("," & DocTMP & ",") Then
                        ' The accumulator always ends with a comma, so prefixing one makes every
                        ' stored code comma-delimited on both sides, and the duplicate check
                        ' cannot match part of a longer code.
                        If Not ("," & ListaGruppiAutorizzati).Contains("," & Riga.Current("CODICE").ToString & ",") Then
                            ListaGruppiAutorizzati = ListaGruppiAutorizzati & Riga.Current("CODICE") & ","
                        End If
                    End If
                Next
            End While
            ' Drops the trailing separator. If no group matched, the result stays an empty string,
            ' the same value returned on failure.
            If ListaGruppiAutorizzati.EndsWith(",") Then ListaGruppiAutorizzati = ListaGruppiAutorizzati.TrimEnd(",")
            Return ListaGruppiAutorizzati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection and checks the three-group combination with no transaction,
    ''' returning -1 when anything fails.
    ''' </summary>
    Public Function ControllaCombinazioneGruppi(ByVal Gruppo1 As String, ByVal Gruppo2 As String, ByVal Gruppo3 As String) As Integer
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ControllaCombinazioneGruppi = ControllaCombinazioneGruppi(DBData, Nothing, Gruppo1, Gruppo2, Gruppo3)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs the same check on a caller-owned connection by passing Nothing as the transaction; a
    ''' failure is logged and gives -1.
    ''' </summary>
    Public Function ControllaCombinazioneGruppi(ByRef DBData As OdbcConnection, ByVal Gruppo1 As String, ByVal Gruppo2 As String, ByVal Gruppo3 As String) As Integer
        Try
            ControllaCombinazioneGruppi = ControllaCombinazioneGruppi(DBData, Nothing, Gruppo1, Gruppo2, Gruppo3)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

#End Region

End Class
