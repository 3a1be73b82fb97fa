' Manages customer-related records for the element registry (an_enti and its satellite tables). It
' upserts and deletes an element's document-import rules, lists the codes an agent or customer may
' see, builds Mellalia shop and agent codes, and turns a potential customer into a definitive
' customer. Parameterless public overloads open their own connection to Login.DBAziendaString,
' plus a transaction for writes, and delegate to the overload that takes DBdata and DBdataTran.
' They commit on success and roll back on failure. The inner overloads catch every exception, log
' it through Utility.LogRecord and return False or "" instead of throwing, so a caller holding the
' transaction must check that result and roll back itself.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.IO
Partial Public Class FunzioniElementi
#Region "Regole importazione documenti"
    ''' <summary>
    ''' Upserts the an_enti_rimp row for Ditta and CodiceElemento inside the caller's transaction,
    ''' and never commits or rolls back. Success returns True. Any failure, including an update that
    ''' touches a row count other than one, is logged and returns False.
    ''' </summary>
    Public Function ModificaRegoleImportazioneDoc(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Ditta As String, ByVal CodiceElemento As String, ByVal ImportaDocumenti As Boolean, ByVal DocumentiEsclusiImportazioni As String) As Boolean
        Try
            'se esiste già modifica altrimenti inserisci
            If If(RecuperaRegoleImportazioneDoc(DBdata, DBdataTran, Ditta, CodiceElemento).CodiceElemento, "").Trim <> "" Then
                Dim MySql As String = "UPDATE an_enti_rimp"
                MySql = MySql & " SET PWUTENTE=?,"
                MySql = MySql & " PWDATA=CURRENT_TIMESTAMP,"
                MySql = MySql & " PWPROGRAMMA=?,"
                ' The flag is written inline as the integer from Utility.Convert_BooleanToInt. A
                ' Nothing exclusion list is stored as an empty string after Utility.ValidateString
                ' in SqlText mode.
                MySql = MySql & " IMPORTADOCUMENTI=" & Utility.Convert_BooleanToInt(ImportaDocumenti) & ","
                MySql = MySql & " DOCUMENTIESCLUSIIMPORTAZIONI='" & Utility.ValidateString(If(DocumentiEsclusiImportazioni, ""), MatchType.SqlText) & "'"
                MySql = MySql & " WHERE DITTA=?"
                MySql = MySql & " AND CODICEELEMENTO=?"
                ' ODBC binds "?" markers by position, so the four AddWithValue calls must stay in
                ' the order PWUTENTE, PWPROGRAMMA, DITTA, CODICEELEMENTO as they appear in the
                ' text.
                Dim MyCom As New OdbcCommand(MySql, DBdata, DBdataTran)
                MyCom.Parameters.AddWithValue("?", Login.Utente & "")
                MyCom.Parameters.AddWithValue("?", Login.ApplicazioneDelTab & "")
                MyCom.Parameters.AddWithValue("?", Ditta & "")
                MyCom.Parameters.AddWithValue("?", CodiceElemento & "")
                ' Exactly one row must change. Zero rows, or several rows for the same key, abort
                ' with an exception that is logged and turned into False.
                If MyCom.ExecuteNonQuery() <> 1 Then Throw New Exception("er_update_an_enti_rimp")
            Else
                If Not InserisciRegoleImportazioneDoc(DBdata, DBdataTran, Ditta, CodiceElemento, ImportaDocumenti, DocumentiEsclusiImportazioni) Then Throw New Exception("er_InserisciRegoleImportazioneDoc")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Standalone delete that owns its connection and transaction and commits only when the inner
    ''' overload succeeds. With no As clause, the True or False result reaches callers as Object.
    ''' </summary>
    Public Function EliminaRegoleImportazioneDoc(ByVal CodiceElemento As String)
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not EliminaRegoleImportazioneDoc(DBdata, DBdataTran, CodiceElemento) Then Throw New Exception("er_EliminaRegoleImportazioneDoc")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' The transaction is Nothing when Open or BeginTransaction failed, so rollback is
            ' attempted only once a transaction exists.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Runs on every path and closes the connection whenever an exception left it open.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes the import rule for CodiceElemento within the caller's transaction, scoped to the
    ''' company in Login.Azienda rather than to a Ditta argument.
    ''' </summary>
    Public Function EliminaRegoleImportazioneDoc(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceElemento As String)
        Try
            Dim Condizione As New Specialized.StringCollection
            ' Rows whose DITTA is NULL or empty also match, so a company-less rule for the same
            ' element is deleted as well.
            Condizione.Add("(DITTA IS NULL OR DITTA = '' OR DITTA='" & Login.Azienda & "')")
            ' Single quotes in the code are doubled for the literal; for example O'B becomes
            ' 'O''B'.
            Condizione.Add("CODICEELEMENTO='" & (CodiceElemento & "").Replace("'", "''") & "'")
            ' Utility.DeleteRecord must report exactly one deleted row. No match, or a company row
            ' plus a company-less row for the same code, fails the call.
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_enti_rimp", Condizione, True) <> 1 Then Throw New Exception("er_delete_an_enti_rimp")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region
#Region "Elementi Autorizzati"
    ''' <summary>
    ''' Opens a connection without a transaction and returns the comma-separated list of authorised
    ''' codes for CodiceEntita. Returns "" on any failure.
    ''' </summary>
    Public Function RecuperaElementiAutorizzati(ByVal CodiceEntita As String) As String
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim mydbtran As OdbcTransaction = Nothing : RecuperaElementiAutorizzati = RecuperaElementiAutorizzati(DBdata, mydbtran, CodiceEntita)
            DBdata.Close()

            Return RecuperaElementiAutorizzati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' For callers that hold an open connection but no transaction; passes Nothing as the
    ''' transaction.
    ''' </summary>
    Public Function RecuperaElementiAutorizzati(ByRef DBdata As OdbcConnection, ByVal CodiceEntita As String) As String
        Try
            Return RecuperaElementiAutorizzati(DBdata, Nothing, CodiceEntita)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Loads the entity by code through PrelevaAnagraficaElementi without addresses or extra data.
    ''' A blank resulting code is treated as "not found" and yields "".
    ''' </summary>
    Public Function RecuperaElementiAutorizzati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceEntita As String) As String
        Try
            Dim Entita As AnagraficaElementi = PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceEntita, ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            If If(Entita.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaElementiAutorizzati")

            Return RecuperaElementiAutorizzati(DBdata, DBdataTran, Entita)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Same as the code-based overload but starts from an already loaded AnagraficaElementi and
    ''' opens its own connection.
    ''' </summary>
    Public Function RecuperaElementiAutorizzati(ByVal Entita As AnagraficaElementi) As String
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim mydbtran As OdbcTransaction = Nothing : RecuperaElementiAutorizzati = RecuperaElementiAutorizzati(DBdata, mydbtran, Entita)
            DBdata.Close()

            Return RecuperaElementiAutorizzati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Builds the list by starting with the entity's own code and appending, comma-separated, the
    ''' CODICE of every an_enti row whose STATO is empty. For example, agent A1 with active elements
    ''' C1 and C2 gives "A1,C1,C2".
    ''' </summary>
    Public Function RecuperaElementiAutorizzati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Entita As AnagraficaElementi) As String
        Try
            Dim Elementi As String = Entita.Codice
            Dim MySql As String = "SELECT CODICE FROM an_enti WHERE STATO='' "
            ' An AGENTE sees rows where it is either agent or capozona. A CLIENTE sees rows billed
            ' to it. Any other Tipo adds no filter, so every row with an empty STATO is appended.
            If Entita.Tipo = "AGENTE" Then MySql = MySql & " AND (AGENTE =? OR CAPOZONA=?) "
            If Entita.Tipo = "CLIENTE" Then MySql = MySql & " AND CLIENTEFATTURAZIONE =? "
            Dim MyCom As New OdbcCommand(MySql, DBdata, DBdataTran)
            If Entita.Tipo = "AGENTE" Then
                ' The agent code is bound twice because the AGENTE branch has two "?" markers.
                MyCom.Parameters.AddWithValue("?", Entita.Codice & "")
                MyCom.Parameters.AddWithValue("?", Entita.Codice & "")
            End If
            If Entita.Tipo = "CLIENTE" Then MyCom.Parameters.AddWithValue("?", Entita.Codice & "")
            Dim Data As OdbcDataReader = MyCom.ExecuteReader
            While Data.Read
                ' No de-duplication is done. An active customer billed to itself appears twice,
                ' for example "C1,C1".
                Elementi = Elementi & "," & Data("CODICE")
            End While
            Data.Close()

            Return Elementi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

#End Region
#Region "Mellalia"
    ''' <summary>
    ''' Builds the Mellalia shop code as "C", then the first character of CategoriaAppartenenza,
    ''' then the category's length, then a leading-zero letter and the numeric code. A missing
    ''' category gives the prefix "CX0".
    ''' </summary>
    Public Function Mellalia_RestituisciCodiceNegozio(ByVal Negozio As AnagraficaElementi) As String
        Try
            Dim CodeTipoCliente As String = ""
            ' A Nothing category compares equal to "" in VB, so it also takes the "CX0" branch.
            If Negozio.CategoriaAppartenenza <> "" Then
                CodeTipoCliente = "C" & Negozio.CategoriaAppartenenza.Substring(0, 1) & Negozio.CategoriaAppartenenza.ToString.Length
            Else
                CodeTipoCliente = "CX0"
            End If
            Dim Appoggio As String = ""
            ' Scans leading zeros and keeps the letter for the last zero position seen. A means
            ' one zero, B two, and so on up to H for eight; further zeros keep H. The first
            ' non-zero character ends the scan.
            For I = 0 To Negozio.Codice.Length - 1
                If Negozio.Codice(I) = "0" Then
                    Select Case I
                        Case 0 : Appoggio = "A"
                        Case 1 : Appoggio = "B"
                        Case 2 : Appoggio = "C"
                        Case 3 : Appoggio = "D"
                        Case 4 : Appoggio = "E"
                        Case 5 : Appoggio = "F"
                        Case 6 : Appoggio = "G"
                        Case 7 : Appoggio = "H"
                    End Select
                Else
                    Exit For
                End If
            Next
            ' Integer.Parse drops the leading zeros that the letter recorded. Category "RETAIL"
            ' with code "00123" gives "CR6B123", and code "000" gives "CR6C0". A non-numeric or
            ' Nothing code throws, is logged and returns "".
            CodeTipoCliente = CodeTipoCliente & Appoggio & Integer.Parse(Negozio.Codice)

            Return CodeTipoCliente
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Same encoding as the shop code but with prefix "B", or "BX0" when the category is empty. For
    ''' example, category "NORD" with code "0045" gives "BN4B45".
    ''' </summary>
    Public Function Mellalia_RestituisciCodiceAgente(ByVal Agente As AnagraficaElementi) As String
        Try
            Dim CodeTipoCliente As String = ""
            If Agente.CategoriaAppartenenza <> "" Then
                CodeTipoCliente = "B" & Agente.CategoriaAppartenenza.Substring(0, 1) & Agente.CategoriaAppartenenza.ToString.Length
            Else
                CodeTipoCliente = "BX0"
            End If
            Dim Appoggio As String = ""
            For I = 0 To Agente.Codice.Length - 1
                If Agente.Codice(I) = "0" Then
                    Select Case I
                        Case 0 : Appoggio = "A"
                        Case 1 : Appoggio = "B"
                        Case 2 : Appoggio = "C"
                        Case 3 : Appoggio = "D"
                        Case 4 : Appoggio = "E"
                        Case 5 : Appoggio = "F"
                        Case 6 : Appoggio = "G"
                        Case 7 : Appoggio = "H"
                    End Select
                Else
                    Exit For
                End If
            Next
            CodeTipoCliente = CodeTipoCliente & Appoggio & Integer.Parse(Agente.Codice)

            Return CodeTipoCliente
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
#End Region
#Region "Trasformazione Cliente Potenziale in definitivo"
    ''' <summary>
    ''' Standalone conversion that owns its connection and transaction. All table rewrites done by
    ''' the inner overload are committed together or rolled back together.
    ''' </summary>
    Public Function TrasformaClientePotenzialeInDefinitivo(ByVal PotenClie As String, ByVal CodiceNew As String, ByVal CodClieFatt As String, ByVal MantieniPotenClie As Boolean, ByVal HashCampiObbligatoriSuClienteAggiuntivi As Hashtable) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not TrasformaClientePotenzialeInDefinitivo(DBdata, DBdataTran, PotenClie, CodiceNew, CodClieFatt, MantieniPotenClie, HashCampiObbligatoriSuClienteAggiuntivi) Then Throw New Exception("er_TrasformaClientePotenzialeInDefinitivo")

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            ' Rolls back every update already made by the inner overload, because that overload
            ' logs and returns False without undoing anything itself.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Converts potential customer PotenClie into customer CodiceNew by renaming its an_enti row
    ''' and repointing every table shown below from PotenClie to CodiceNew. It then optionally
    ''' recreates PotenClie as a linked record and applies the extra mandatory fields. Only the
    ''' an_enti update at the end of the keep branch and the extra-field update check their row
    ''' counts; all other statements may match no rows.
    ''' </summary>
    Public Function TrasformaClientePotenzialeInDefinitivo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal PotenClie As String, ByVal CodiceNew As String, ByVal CodClieFatt As String, ByVal MantieniPotenClie As Boolean, ByVal HashCampiObbligatoriSuClienteAggiuntivi As Hashtable) As Boolean
        Dim Parametri As Generic.Dictionary(Of String, String)
        Try
            ' GestioneElementi parameters are read once here and consulted only for CODSTDCODELE
            ' when choosing the standard account.
            Parametri = Utility.GetParameters("GestioneElementi", "", True)
            'Leggo i dati di potenclie per i dati anagrafici che non modificherò. 
            Dim PotenClieAnagr As FunzioniElementi.AnagraficaElementi = PrelevaAnagraficaElementi(DBdata, DBdataTran, PotenClie, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            ' The record is read before the rename, because after the next update PotenClie no
            ' longer exists in an_enti. Its Nazione is still needed for the default account
            ' lookup.
            If If(PotenClieAnagr.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & PotenClie)

            Dim MySql As String = ""
            If CodiceNew = CodClieFatt Then 'se su relazioni e anagrafica lo setto agente altrimenti lo lascio potenclie
                MySql = "UPDATE an_enti " & _
                        "SET TIPO='CLIENTE'," & _
                        "CODICE=?, " & _
                        "CLIENTEFATTURAZIONE=?, " & _
                        "ALIASCODICE=?, " & _
                        "ELEMENTO=? " & _
                        "WHERE CODICE=?"
            Else
                MySql = "UPDATE an_enti " & _
                        "SET TIPO='CLIENTE'," & _
                        "CODICE=?, " & _
                        "CLIENTEFATTURAZIONE=?, " & _
                        "ALIASCODICE=?, " & _
                        "ELEMENTO=? " & _
                        "WHERE CODICE=?"
            End If
            ' Marker order is CODICE, CLIENTEFATTURAZIONE, ALIASCODICE, ELEMENTO, then the WHERE
            ' code. ALIASCODICE is overwritten with the new code.
            Dim MyCom As New OdbcCommand(MySql, DBdata, DBdataTran)
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", CodClieFatt & "")
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            ' ELEMENTO receives the CodClieFatt value in both cases. With CodiceNew C100 and
            ' CodClieFatt C100 it is C100, and with CodClieFatt C050 it is C050.
            MyCom.Parameters.AddWithValue("?", If(CodiceNew = CodClieFatt, CodiceNew, CodClieFatt) & "")
            MyCom.Parameters.AddWithValue("?", PotenClie & "")
            MyCom.ExecuteNonQuery()

            ' Contacts and addresses are repointed to the new code so they follow the renamed
            ' element.
            MySql = "UPDATE an_enti_cont " & _
                    "SET TIPOELEMENTO='CLIENTE'," & _
                    "ELEMENTO=? " & _
                    "WHERE ELEMENTO=?"
            MyCom = New OdbcCommand(MySql, DBdata, DBdataTran)
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", PotenClie & "")
            MyCom.ExecuteNonQuery()

            MySql = "UPDATE an_enti_indi " & _
                    "SET ELEMENTO=? " & _
                    "WHERE ELEMENTO=?"
            MyCom = New OdbcCommand(MySql, DBdata, DBdataTran)
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", PotenClie & "")
            MyCom.ExecuteNonQuery()

            'su clie pfin li metto in agente do per scontato che il clifatt è uguale al codice
            Dim ContoStandard As String = ""
            ' A standard account is computed only when the customer bills to itself. Otherwise
            ' ContoStandard stays "" and CONTOSTANDARD is cleared by the an_enti_pfin update.
            If CodiceNew = CodClieFatt Then
                ' CODSTDCODELE must be present, non-empty and parse as True for the account to
                ' equal the new code. A value that Boolean.Parse rejects throws and fails the
                ' whole conversion.
                If Parametri.ContainsKey("CODSTDCODELE") AndAlso Parametri("CODSTDCODELE") <> "" AndAlso Boolean.Parse(Parametri("CODSTDCODELE")) = True Then
                    ContoStandard = CodiceNew
                Else
                    ' Nothing from RecuperaContoStandardDefault is a failure. An empty prefix
                    ' leaves the account empty. Otherwise the prefix is joined to the code, so
                    ' "PRE" with C100 gives "PRE" & "C100".
                    Dim DefaultCustomer As String = RecuperaContoStandardDefault(DBdata, DBdataTran, "CLIENTE", PotenClieAnagr.Nazione)
                    If DefaultCustomer Is Nothing Then Throw New Exception("er_RecuperaContoStandardDefault_CLIENTE_" & PotenClieAnagr.Nazione)
                    If If(DefaultCustomer, "").Trim <> "" Then ContoStandard = DefaultCustomer & CodiceNew
                End If
            End If
            MySql = "UPDATE an_enti_pfin " & _
                    "SET TIPOELEMENTO='CLIENTE'," & _
                    "ELEMENTO=?," & _
                    "CONTOSTANDARD=? " & _
                    "WHERE ELEMENTO=?"
            MyCom = New OdbcCommand(MySql, DBdata, DBdataTran)
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", ContoStandard & "")
            MyCom.Parameters.AddWithValue("?", PotenClie & "")
            MyCom.ExecuteNonQuery()

            MySql = "UPDATE an_enti_blk " & _
                    "SET TIPOELEMENTO='CLIENTE'," & _
                    "ELEMENTO=? " & _
                    "WHERE ELEMENTO=?"
            MyCom = New OdbcCommand(MySql, DBdata, DBdataTran)
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", PotenClie & "")
            MyCom.ExecuteNonQuery()

            MySql = "UPDATE an_enti_all " & _
                    "SET TIPOELEMENTO='CLIENTE'," & _
                    "CODICEELEMENTO=? " & _
                    "WHERE CODICEELEMENTO=?"
            MyCom = New OdbcCommand(MySql, DBdata, DBdataTran)
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", PotenClie & "")
            MyCom.ExecuteNonQuery()

            MySql = "UPDATE an_enti_dicesen " & _
                    "SET TIPOELEMENTO='CLIENTE'," & _
                    "ELEMENTO=? " & _
                    "WHERE ELEMENTO=?"
            MyCom = New OdbcCommand(MySql, DBdata, DBdataTran)
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", PotenClie & "")
            MyCom.ExecuteNonQuery()

            ' Offer and fatpro documents get CodiceNew as both holder and CLIENTEFATTURAZIONE,
            ' even when CodClieFatt differs from CodiceNew.
            MySql = "UPDATE dt_offven_head " & _
                    "SET CLIENTEFATTURAZIONE=?," & _
                    "INTESTATARIO=? " & _
                    "WHERE INTESTATARIO=?"
            MyCom = New OdbcCommand(MySql, DBdata, DBdataTran)
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", PotenClie & "")
            MyCom.ExecuteNonQuery()

            MySql = "UPDATE dt_offven_rows " & _
                    "SET CLIENTEFATTURAZIONE=?," & _
                    "ELEMENTO=? " & _
                    "WHERE ELEMENTO=?"
            MyCom = New OdbcCommand(MySql, DBdata, DBdataTran)
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", PotenClie & "")
            MyCom.ExecuteNonQuery()

            MySql = "UPDATE dt_offven_tran " & _
                    "SET CLIENTEFATTURAZIONE=?," & _
                    "ELEMENTO=? " & _
                    "WHERE ELEMENTO=?"
            MyCom = New OdbcCommand(MySql, DBdata, DBdataTran)
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", PotenClie & "")
            MyCom.ExecuteNonQuery()


            MySql = "UPDATE dt_fatpro_head " & _
                   "SET CLIENTEFATTURAZIONE=?," & _
                   "INTESTATARIO=? " & _
                   "WHERE INTESTATARIO=?"
            MyCom = New OdbcCommand(MySql, DBdata, DBdataTran)
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", PotenClie & "")
            MyCom.ExecuteNonQuery()

            MySql = "UPDATE dt_fatpro_rows " & _
                    "SET CLIENTEFATTURAZIONE=?," & _
                    "ELEMENTO=? " & _
                    "WHERE ELEMENTO=?"
            MyCom = New OdbcCommand(MySql, DBdata, DBdataTran)
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", PotenClie & "")
            MyCom.ExecuteNonQuery()

            'Aggiorno il magazzino anche se il cliente potenziale è di tipo 'mantieni'. Il nuovo cliente ereditera quel magazzino.
            MySql = "UPDATE an_magazzini " & _
                    "SET CODICE=? " & _
                    "WHERE CODICE=? AND  TIPOELEMENTOASSOCIATO='POTENCLIE' AND CODICEELEMENTOASSOCIATO=?"
            MyCom = New OdbcCommand(MySql, DBdata, DBdataTran)
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", PotenClie & "")
            MyCom.Parameters.AddWithValue("?", PotenClie & "")
            MyCom.ExecuteNonQuery()

            ' Every warehouse still associated with the potential customer, not only the one named
            ' after it, becomes associated with the new customer.
            MySql = "UPDATE an_magazzini " & _
                    "SET TIPOELEMENTOASSOCIATO='CLIENTE'," & _
                    "CODICEELEMENTOASSOCIATO=? " & _
                    "WHERE TIPOELEMENTOASSOCIATO='POTENCLIE' AND CODICEELEMENTOASSOCIATO=?"
            MyCom = New OdbcCommand(MySql, DBdata, DBdataTran)
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", PotenClie & "")
            MyCom.ExecuteNonQuery()

            ' Delivery headers, rows and transport records change their element only where typed
            ' POTENCLIE. Their destination warehouse is renamed separately, matching the warehouse
            ' renamed above.
            MySql = "UPDATE dt_ddttra_head " & _
                    "SET TIPOELEMENTO='CLIENTE'," & _
                    "CODICEELEMENTO=? " & _
                    "WHERE TIPOELEMENTO='POTENCLIE' AND  CODICEELEMENTO=?"
            MyCom = New OdbcCommand(MySql, DBdata, DBdataTran)
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", PotenClie & "")
            MyCom.ExecuteNonQuery()

            ' The destination update has no type filter, so any destination equal to PotenClie
            ' follows the renamed warehouse.
            MySql = "UPDATE dt_ddttra_head " & _
                    "SET MAGAZZINODESTINAZIONE=? " & _
                    "WHERE MAGAZZINODESTINAZIONE=?"
            MyCom = New OdbcCommand(MySql, DBdata, DBdataTran)
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", PotenClie & "")
            MyCom.ExecuteNonQuery()

            MySql = "UPDATE dt_ddttra_rows " & _
                    "SET TIPOELEMENTO='CLIENTE'," & _
                    "CODICEELEMENTO=? " & _
                    "WHERE TIPOELEMENTO='POTENCLIE' AND  CODICEELEMENTO=?"
            MyCom = New OdbcCommand(MySql, DBdata, DBdataTran)
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", PotenClie & "")
            MyCom.ExecuteNonQuery()

            MySql = "UPDATE dt_ddttra_rows " & _
                    "SET MAGAZZINODESTINAZIONE=? " & _
                    "WHERE MAGAZZINODESTINAZIONE=?"
            MyCom = New OdbcCommand(MySql, DBdata, DBdataTran)
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", PotenClie & "")
            MyCom.ExecuteNonQuery()

            MySql = "UPDATE dt_ddttra_tran " & _
                    "SET TIPOELEMENTO='CLIENTE'," & _
                    "CODICEELEMENTO=? " & _
                    "WHERE TIPOELEMENTO='POTENCLIE' AND  CODICEELEMENTO=?"
            MyCom = New OdbcCommand(MySql, DBdata, DBdataTran)
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", PotenClie & "")
            MyCom.ExecuteNonQuery()

            MySql = "UPDATE dt_ddttra_tran " & _
                    "SET MAGAZZINODESTINAZIONE=? " & _
                    "WHERE MAGAZZINODESTINAZIONE=?"
            MyCom = New OdbcCommand(MySql, DBdata, DBdataTran)
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", PotenClie & "")
            MyCom.ExecuteNonQuery()

            ' Stock movements and stock levels are moved to the renamed warehouse so they stay
            ' attached to it.
            MySql = "UPDATE dt_maga_mov " & _
                    "SET MAGAZZINO=? " & _
                    "WHERE MAGAZZINO=?"
            MyCom = New OdbcCommand(MySql, DBdata, DBdataTran)
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", PotenClie & "")
            MyCom.ExecuteNonQuery()

            ' Movements typed POTENCLIE also get the new customer as their element.
            MySql = "UPDATE dt_maga_mov " & _
                    "SET TIPOELEMENTO='CLIENTE'," & _
                    "CODICEELEMENTO=? " & _
                    "WHERE TIPOELEMENTO='POTENCLIE' AND  CODICEELEMENTO=?"
            MyCom = New OdbcCommand(MySql, DBdata, DBdataTran)
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", PotenClie & "")
            MyCom.ExecuteNonQuery()

            MySql = "UPDATE dt_maga_gia " & _
                    "SET MAGAZZINO=? " & _
                    "WHERE MAGAZZINO=?"
            MyCom = New OdbcCommand(MySql, DBdata, DBdataTran)
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", PotenClie & "")
            MyCom.ExecuteNonQuery()

            ' Archive, reference, ticket and complaint records replace the code wherever it
            ' matches, with no type condition.
            MySql = "UPDATE dt_arch " & _
                    "SET ELEINTESTATARIO=? " & _
                    "WHERE ELEINTESTATARIO=?"
            MyCom = New OdbcCommand(MySql, DBdata, DBdataTran)
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", PotenClie & "")
            MyCom.ExecuteNonQuery()

            MySql = "UPDATE dt_arch_filt " & _
                    "SET ELEINTESTATARIO=? " & _
                    "WHERE ELEINTESTATARIO=?"
            MyCom = New OdbcCommand(MySql, DBdata, DBdataTran)
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", PotenClie & "")
            MyCom.ExecuteNonQuery()

            MySql = "UPDATE an_prod_ref " & _
                    "SET CODICEELEMENTO=? " & _
                    "WHERE CODICEELEMENTO=?"
            MyCom = New OdbcCommand(MySql, DBdata, DBdataTran)
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", PotenClie & "")
            MyCom.ExecuteNonQuery()


            MySql = "UPDATE dt_ticket " & _
                    "SET CODICEELEMENTO=? " & _
                    "WHERE CODICEELEMENTO=?"
            MyCom = New OdbcCommand(MySql, DBdata, DBdataTran)
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", PotenClie & "")
            MyCom.ExecuteNonQuery()

            MySql = "UPDATE dt_reclami_comp " & _
                    "SET CODICEELEMENTO=? " & _
                    "WHERE CODICEELEMENTO=?"
            MyCom = New OdbcCommand(MySql, DBdata, DBdataTran)
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", PotenClie & "")
            MyCom.ExecuteNonQuery()

            'aggiornare al cliente le adesioni ai listini
            MySql = "UPDATE dt_listin_head " & _
                      "SET CODICEELEMENTO=?, " & _
                      "TIPOELEMENTO='CLIENTE' " & _
                      "WHERE CODICEELEMENTO=? AND TIPOELEMENTO='POTENCLIE' "
            MyCom = New OdbcCommand(MySql, DBdata, DBdataTran)
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", PotenClie & "")
            MyCom.ExecuteNonQuery()

            'AGGIORNO I RAPPORTINI
            MySql = "UPDATE dt_rapportini_head " & _
                      "SET CLIENTE=? " & _
                      "WHERE CLIENTE=? "
            MyCom = New OdbcCommand(MySql, DBdata, DBdataTran)
            MyCom.Parameters.AddWithValue("?", CodiceNew & "")
            MyCom.Parameters.AddWithValue("?", PotenClie & "")
            MyCom.ExecuteNonQuery()


            'GESTIONE PROGETTI
            'Non devo  aggiornare dei progetti. I progetti saranno degli elementi POTENCLIE anche dopo la sua conversione a cliente.

            If MantieniPotenClie Then
                ' Reads the already converted record under CodiceNew, so the recreated potential
                ' customer copies the customer's current data.
                Dim PotenClieAnagr2 As FunzioniElementi.AnagraficaElementi = PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceNew, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                If PotenClieAnagr2.Codice = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & CodiceNew)
                ' A self-billed customer is recreated under PotenClie as type POTENCLIE, passing
                ' PotenClie where the other branch passes the converted record's
                ' ClienteFatturazione. Otherwise it is recreated as type "PTDE".
                If CodiceNew = CodClieFatt Then
                    If Not CopiaElemento(DBdata, DBdataTran, CodiceNew, PotenClie, "POTENCLIE", PotenClieAnagr2.AliasCodice, PotenClieAnagr2.RagioneSociale, PotenClieAnagr2.PartitaIVA, PotenClieAnagr2.CodiceFiscale, PotenClieAnagr2.Persona, PotenClieAnagr2.Lingua, PotenClieAnagr2.Nazione, PotenClieAnagr2.Zona, PotenClieAnagr2.Valuta, PotenClieAnagr2.CategoriaAppartenenza, PotenClieAnagr2.Sigla, True, True, True, True, True, True, True, PotenClie, PotenClieAnagr2.Capozona, PotenClieAnagr2.Agente, PotenClieAnagr2.Associazione, PotenClieAnagr2.Consorzio, PotenClieAnagr2.Negozio, False, False, PotenClieAnagr2.AreaManager, PotenClieAnagr2.ClasseISIC, PotenClieAnagr2.Fascia) Then
                        Throw New Exception("er_CopiaElemento_MANTIENI_POTENCLIE_" & CodiceNew & "_" & PotenClie)
                    End If
                Else
                    If Not CopiaElemento(DBdata, DBdataTran, CodiceNew, PotenClie, "PTDE", PotenClieAnagr2.AliasCodice, PotenClieAnagr2.RagioneSociale, PotenClieAnagr2.PartitaIVA, PotenClieAnagr2.CodiceFiscale, PotenClieAnagr2.Persona, PotenClieAnagr2.Lingua, PotenClieAnagr2.Nazione, PotenClieAnagr2.Zona, PotenClieAnagr2.Valuta, PotenClieAnagr2.CategoriaAppartenenza, PotenClieAnagr2.Sigla, True, True, True, True, True, True, True, PotenClieAnagr2.ClienteFatturazione, PotenClieAnagr2.Capozona, PotenClieAnagr2.Agente, PotenClieAnagr2.Associazione, PotenClieAnagr2.Consorzio, PotenClieAnagr2.Negozio, False, False, PotenClieAnagr2.AreaManager, PotenClieAnagr2.ClasseISIC, PotenClieAnagr2.Fascia) Then
                        Throw New Exception("er_CopiaElemento_MANTIENI_POTENCLIE_" & CodiceNew & "_" & PotenClie)
                    End If
                End If
                ' Links the recreated record to the new customer and sets its STATO to 'A'. Zero
                ' updated rows means the copy did not produce the row, and the conversion fails.
                MySql = "UPDATE an_enti " & _
                        "SET ELEMENTO=?," & _
                        "STATO='A' " & _
                        "WHERE CODICE=?"
                MyCom = New OdbcCommand(MySql, DBdata, DBdataTran)
                MyCom.Parameters.AddWithValue("?", CodiceNew & "")
                MyCom.Parameters.AddWithValue("?", PotenClie & "")
                If MyCom.ExecuteNonQuery <= 0 Then Throw New Exception("er_ManiteniPotenClie")
            End If

            ' Each Hashtable key is written into the statement text as a column name, so every key
            ' must be an an_enti column. Each value is bound as a trimmed string, and Nothing
            ' becomes "". Keys and values are collected in the same loop, so their order stays
            ' aligned whatever the enumeration order.
            If Not HashCampiObbligatoriSuClienteAggiuntivi Is Nothing AndAlso HashCampiObbligatoriSuClienteAggiuntivi.Count > 0 Then
                'update sull'anagrafica cliente
                MySql = "UPDATE an_enti " & _
                    "SET "
                Dim ValoriCampi As New List(Of Object)
                For Each Macro As DictionaryEntry In HashCampiObbligatoriSuClienteAggiuntivi
                    MySql = MySql & Macro.Key & "=?, "
                    ValoriCampi.Add((Macro.Value & "").trim)
                Next
                ' Removes the trailing ", " left by the loop. For example {NOTE:" x "} becomes
                ' "UPDATE an_enti SET NOTE=? WHERE CODICE=?" with value "x".
                MySql = MySql.Trim.TrimEnd(",")

                MySql = MySql & " WHERE CODICE=? "
                ' With MantieniPotenClie set, the recreated PotenClie record receives the same
                ' mandatory fields as the new customer.
                If MantieniPotenClie Then MySql = MySql & " OR CODICE=?"
                MyCom = New OdbcCommand(MySql, DBdata, DBdataTran)
                For Each Valore As Object In ValoriCampi
                    MyCom.Parameters.AddWithValue("?", Valore)
                Next
                MyCom.Parameters.AddWithValue("?", CodiceNew & "")
                If MantieniPotenClie Then MyCom.Parameters.AddWithValue("?", PotenClie & "")
                ' At least one row must change, otherwise the conversion fails.
                If MyCom.ExecuteNonQuery <= 0 Then Throw New Exception("er_UPD_CampiAggiuntiviObbligatoriCliente")
            End If


            Return True
        Catch ex As Exception
            ' Nothing is rolled back here; the caller owning DBdataTran must roll back on False,
            ' as the standalone overload does.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region



End Class
