' Translates a document's send state between its enumeration and the one-letter codes stored in
' STATOINVIO, works out a document's current state from the archive tables, and writes new states.
' CalcolaStatoInvioDocumento checks the transit, send-queue and sent tables, first for the
' document and then for its other versions, and returns the first match. SettaStatoInvioDocumento
' writes the code on dt_arch, copies it onto the source header table for some document types, and
' marks the other versions when a send is recorded. InserisciInCodaXSettaStatoInvioDocumento only
' queues a requested change instead of applying it. Each operation has a wrapper that opens its
' own ODBC connection and transaction, and an overload that runs on a connection and transaction
' the caller supplies, so that several calls can share one commit.
Imports System.Data.odbc
Imports Ionic.Zip
Imports System.Web.HttpUtility
Imports ReportWriter

Partial Public Class FunzioniDocumentale
    'LOGIN E UTILITY

    Public Shared Function ConvertiStatoInvio_DaEnumeratore_ACodice(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal Utility As TelnoVan.TelnoVan, ByVal Enumeratore As FunzioniDocumentale.StatoInvioDocumento) As String
        Try
            Dim Codice As String = ""

            ' Each enumeration value has its own letter, and the reverse conversion below reads
            ' the same letters back. Any value not listed here leaves the code as an empty string.
            Select Case Enumeratore
                Case StatoInvioDocumento.NonInviato
                    Codice = "N"
                Case StatoInvioDocumento.InAreaTransito
                    Codice = "T"
                Case StatoInvioDocumento.InCodaInvio
                    Codice = "C"
                Case StatoInvioDocumento.Inviato
                    Codice = "I"
                Case StatoInvioDocumento.InAreaTransitoAltraVersione
                    Codice = "V"
                Case StatoInvioDocumento.InCodaInvioAltraVersione
                    Codice = "Z"
                Case StatoInvioDocumento.InviatoAltraVersione
                    Codice = "Y"
            End Select

            Return Codice
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function ConvertiStatoInvio_DaCodice_AEnumeratore(ByVal Codice As String) As StatoInvioDocumento
        Try
            ' Delegates to the shared overload, passing this instance's Login and Utility.
            Return ConvertiStatoInvio_DaCodice_AEnumeratore(Login, Utility, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Shared Function ConvertiStatoInvio_DaCodice_AEnumeratore(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal Utility As TelnoVan.TelnoVan, ByVal Codice As String) As StatoInvioDocumento
        Try
            Dim StatoInvio As StatoInvioDocumento = StatoInvioDocumento.NonInviato

            ' A null code becomes empty, and the code is trimmed and upper-cased before matching,
            ' so " t " gives InAreaTransito. An empty or unknown code falls to Case Else and
            ' returns NonInviato.
            Select Case If(Codice, "").Trim.ToUpper
                Case "N"
                    StatoInvio = StatoInvioDocumento.NonInviato
                Case "T"
                    StatoInvio = StatoInvioDocumento.InAreaTransito
                Case "C"
                    StatoInvio = StatoInvioDocumento.InCodaInvio
                Case "I"
                    StatoInvio = StatoInvioDocumento.Inviato
                Case "V"
                    StatoInvio = StatoInvioDocumento.InAreaTransitoAltraVersione
                Case "Z"
                    StatoInvio = StatoInvioDocumento.InCodaInvioAltraVersione
                Case "Y"
                    StatoInvio = StatoInvioDocumento.InviatoAltraVersione
                Case Else
                    StatoInvio = StatoInvioDocumento.NonInviato
            End Select

            Return StatoInvio
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function CalcolaStatoInvioDocumento(ByVal CodiceDoc As Integer) As FunzioniDocumentale.StatoInvioDocumento
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' This wrapper only reads, but it still opens its own connection and transaction and
            ' commits them. If anything throws, it rolls back, logs the error and reports
            ' NonInviato. The Finally block closes the connection in every case.
            Dim StatoInvioDocumento As FunzioniDocumentale.StatoInvioDocumento = CalcolaStatoInvioDocumento(DBData, DBDataTran, CodiceDoc)

            DBDataTran.Commit()
            DBData.Close()

            Return StatoInvioDocumento
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)

            Return FunzioniDocumentale.StatoInvioDocumento.NonInviato
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Order matters: transit, then send queue, then sent, and only then the other versions. The
    ''' first table with a matching row decides the result, so a document found both in transit and
    ''' among the sent ones is reported as InAreaTransito. Every error, including an unknown
    ''' document, is logged and returns NonInviato.
    ''' </summary>
    Public Function CalcolaStatoInvioDocumento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceDoc As Integer) As FunzioniDocumentale.StatoInvioDocumento
        Try
            'cerco se il documento è in area di transito
            Dim Sql As String = "SELECT COUNT(*) FROM dt_arch_doctr" & _
                                " WHERE CODICE=" & CodiceDoc
            Dim DbComm As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbComm = New OdbcCommand(Sql, DBdata)
            Else
                DbComm = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            ' ExecuteScalar returns the COUNT(*) as an Object, which is compared here with 0. Any
            ' count of one or more means the document has a row in that table.
            If DbComm.ExecuteScalar() > 0 Then
                Return StatoInvioDocumento.InAreaTransito
            End If

            'cerco se il documento è in coda di invio
            Sql = "SELECT COUNT(*) FROM dt_arch_mailxinv_doc" & _
                  " WHERE CODICEDOCUMENTO=" & CodiceDoc
            If DBdataTran Is Nothing Then
                DbComm = New OdbcCommand(Sql, DBdata)
            Else
                DbComm = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            If DbComm.ExecuteScalar() > 0 Then
                Return StatoInvioDocumento.InCodaInvio
            End If

            'cerco se il documento è inviato
            Sql = "SELECT COUNT(*) FROM dt_arch_docinv" & _
                  " WHERE CODICE=" & CodiceDoc
            If DBdataTran Is Nothing Then
                DbComm = New OdbcCommand(Sql, DBdata)
            Else
                DbComm = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            If DbComm.ExecuteScalar() > 0 Then
                Return StatoInvioDocumento.Inviato
            End If

            'recupero le proprietà del documento
            Dim ProprietaDoc As FunzioniDocumentale.DocumentProperty = ProprietaDocumento(DBdata, DBdataTran, CodiceDoc)

            ' When the document's properties come back with no positive Codice, the document is
            ' treated as missing. The exception is caught below, so the method returns NonInviato.
            If Not ProprietaDoc.Codice > 0 Then Throw New Exception("er_Documento")

            ' The result is a comma-separated list of version codes. Each query below rewrites it
            ' into a quoted IN list, so "12,15" becomes IN('12','15').
            Dim IdsVersioni As String = RecuperaListaCodiciVersioniDocumento(DBdata, DBdataTran, ProprietaDoc)

            'se  il documento non ha altre version allora finisce qui
            If Not If(IdsVersioni, "").Trim = "" Then
                'cerco se il documento è in area di transito
                Sql = "SELECT COUNT(*) FROM dt_arch_doctr" & _
                      " WHERE CODICE IN('" & IdsVersioni.Replace(",", "','") & "')"
                If DBdataTran Is Nothing Then
                    DbComm = New OdbcCommand(Sql, DBdata)
                Else
                    DbComm = New OdbcCommand(Sql, DBdata, DBdataTran)
                End If

                If DbComm.ExecuteScalar() > 0 Then
                    Return StatoInvioDocumento.InAreaTransitoAltraVersione
                End If

                'cerco se il documento è in coda di invio
                Sql = "SELECT COUNT(*) FROM dt_arch_mailxinv_doc" & _
                      " WHERE CODICEDOCUMENTO IN('" & IdsVersioni.Replace(",", "','") & "')"
                If DBdataTran Is Nothing Then
                    DbComm = New OdbcCommand(Sql, DBdata)
                Else
                    DbComm = New OdbcCommand(Sql, DBdata, DBdataTran)
                End If

                If DbComm.ExecuteScalar() > 0 Then
                    Return StatoInvioDocumento.InCodaInvioAltraVersione
                End If

                'cerco se il documento è inviato
                Sql = "SELECT COUNT(*) FROM dt_arch_docinv" & _
                      " WHERE CODICE IN('" & IdsVersioni.Replace(",", "','") & "')"
                If DBdataTran Is Nothing Then
                    DbComm = New OdbcCommand(Sql, DBdata)
                Else
                    DbComm = New OdbcCommand(Sql, DBdata, DBdataTran)
                End If

                If DbComm.ExecuteScalar() > 0 Then
                    Return StatoInvioDocumento.InviatoAltraVersione
                End If
            End If

            'documento non presente in area di transito, non presente in coda e non inviato
            'ed inesistente anche in altre versioni
            Return StatoInvioDocumento.NonInviato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return StatoInvioDocumento.NonInviato
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that opens its own connection and transaction. If the overload returns False, it
    ''' throws so that the dt_arch update, the header update and the version updates are all rolled
    ''' back together.
    ''' </summary>
    Public Function SettaStatoInvioDocumento(ByVal CodiceDoc As Integer, ByVal NewStatoInvio As StatoInvioDocumento) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not SettaStatoInvioDocumento(DBData, DBDataTran, CodiceDoc, NewStatoInvio) Then Throw New Exception("er_SettaStatoInvioDocumento")

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)

            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads the document's properties from its code and requires a positive Codice before handing
    ''' over to the overload that takes the properties.
    ''' </summary>
    Public Function SettaStatoInvioDocumento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceDoc As Integer, ByVal NewStatoInvio As StatoInvioDocumento) As Boolean
        Try
            Dim ProprietaDoc As FunzioniDocumentale.DocumentProperty = ProprietaDocumento(DBdata, DBdataTran, CodiceDoc)

            If Not ProprietaDoc.Codice > 0 Then Throw New Exception("er_Documento")

            Return SettaStatoInvioDocumento(DBdata, DBdataTran, ProprietaDoc, NewStatoInvio)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the new code on the document's dt_arch row. For document types flagged with
    ''' ASSOCIAZIONEINPEGASO = 1 that carry a positive AliasCodice, it also writes a code on the
    ''' matching header row. When a send is recorded, it marks the other versions as well. Every
    ''' failure is logged and returns False, which makes the wrapper roll back.
    ''' </summary>
    Public Function SettaStatoInvioDocumento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Documento As FunzioniDocumentale.DocumentProperty, ByVal NewStatoInvio As StatoInvioDocumento) As Boolean
        Try
            'ottengo il codice da settare
            Dim NewStatoInvioCodice As String = ConvertiStatoInvio_DaEnumeratore_ACodice(NewStatoInvio)
            'setto lo stato sull'area di transito
            Dim Where As New Collections.Specialized.StringCollection
            ' SetFlag must return 1 for the dt_arch row chosen by CODICE. Any other result throws
            ' "er_STATOINVIO".
            Where.Add("CODICE=" & Documento.Codice)

            If Not Utility.SetFlag(DBdata, DBdataTran, "dt_arch", NewStatoInvioCodice, "STATOINVIO", Where) = 1 Then Throw New Exception("er_STATOINVIO")

            ' ODBC binds "?" placeholders by position, so the parameter name given below does not
            ' matter.
            Dim SqlProcedure As String = "SELECT ASSOCIAZIONEINPEGASO FROM an_tipidoc WHERE CODICE=?"
            Dim DbCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCommand = New OdbcCommand(SqlProcedure, DBdata)
            Else
                DbCommand = New OdbcCommand(SqlProcedure, DBdata, DBdataTran)
            End If
            DbCommand.Parameters.AddWithValue("@CODICE", If(Documento.TipoDocumento, ""))
            ' Appending "" turns a missing row into an empty string, so the test below passes only
            ' when the stored value reads "1".
            Dim VieneDaPegaso As String = CStr(DbCommand.ExecuteScalar & "")
            If VieneDaPegaso IsNot DBNull.Value AndAlso Not If(VieneDaPegaso, "").ToString.ToLower = "" AndAlso If(VieneDaPegaso, "").ToString.ToLower = "1" Then
                If Documento.AliasCodice > 0 Then
                    Dim NewStatoInvioTestata As String = ConvertiStatoInvio_DaEnumeratore_ACodice(StatoInvioDocumento.NonInviato)
                    ' Only the current version (Codice equal to CodiceVersioneAtt) passes its own
                    ' state to the header. An older version turns a transit, queued or sent state
                    ' into its "other version" counterpart. For example, Inviato on an older
                    ' version writes the InviatoAltraVersione code on the header, while NonInviato
                    ' stays NonInviato through Case Else.
                    If Documento.Codice = Documento.CodiceVersioneAtt Then
                        NewStatoInvioTestata = ConvertiStatoInvio_DaEnumeratore_ACodice(NewStatoInvio)
                    Else
                        Select Case NewStatoInvio
                            Case StatoInvioDocumento.InAreaTransito, StatoInvioDocumento.InAreaTransitoAltraVersione
                                NewStatoInvioTestata = ConvertiStatoInvio_DaEnumeratore_ACodice(StatoInvioDocumento.InAreaTransitoAltraVersione)
                            Case StatoInvioDocumento.InCodaInvio, StatoInvioDocumento.InCodaInvioAltraVersione
                                NewStatoInvioTestata = ConvertiStatoInvio_DaEnumeratore_ACodice(StatoInvioDocumento.InCodaInvioAltraVersione)
                            Case StatoInvioDocumento.Inviato, StatoInvioDocumento.InviatoAltraVersione
                                NewStatoInvioTestata = ConvertiStatoInvio_DaEnumeratore_ACodice(StatoInvioDocumento.InviatoAltraVersione)
                            Case Else
                                NewStatoInvioTestata = ConvertiStatoInvio_DaEnumeratore_ACodice(NewStatoInvio)
                        End Select
                    End If

                    ' TipoRiferimento chooses the header table, and AliasCodice locates the row
                    ' through its CHIAVE column. In every table, SetFlag must return 1 for the
                    ' INVIATO field, otherwise the type-specific exception aborts the whole
                    ' change. PACKINGLIST and any unlisted type update no header.
                    Select Case Documento.TipoRiferimento
                        Case "ORDINEACQUISTO"
                            Where = New Collections.Specialized.StringCollection
                            Where.Add("CHIAVE=" & Documento.AliasCodice)
                            If Not Utility.SetFlag(DBdata, DBdataTran, "dt_ordacq_head", NewStatoInvioTestata, "INVIATO", Where) = 1 Then Throw New Exception("er_dt_testataordineacquisto_INVIATO")
                        Case "ORDINECONTOLAVORO"
                            Where = New Collections.Specialized.StringCollection
                            Where.Add("CHIAVE=" & Documento.AliasCodice)
                            If Not Utility.SetFlag(DBdata, DBdataTran, "dt_ordter_head", NewStatoInvioTestata, "INVIATO", Where) = 1 Then Throw New Exception("er_dt_testataordinecontolavoro_INVIATO")
                        Case "DDTTRASPORTO"
                            Where = New Collections.Specialized.StringCollection
                            Where.Add("CHIAVE=" & Documento.AliasCodice)
                            If Not Utility.SetFlag(DBdata, DBdataTran, "dt_ddttra_head", NewStatoInvioTestata, "INVIATO", Where) = 1 Then Throw New Exception("er_dt_testataddttrasporto_INVIATO")
                        Case "OFFERTAVENDITA"
                            Where = New Collections.Specialized.StringCollection
                            Where.Add("CHIAVE=" & Documento.AliasCodice)
                            If Not Utility.SetFlag(DBdata, DBdataTran, "dt_offven_head", NewStatoInvioTestata, "INVIATO", Where) = 1 Then Throw New Exception("er_dt_offertevenditatestata_INVIATO")
                        Case "ORDINEVENDITA"
                            Where = New Collections.Specialized.StringCollection
                            Where.Add("CHIAVE=" & Documento.AliasCodice)
                            If Not Utility.SetFlag(DBdata, DBdataTran, "dt_ordven_head", NewStatoInvioTestata, "INVIATO", Where) = 1 Then Throw New Exception("er_dt_testataordinevendita_INVIATO")
                        Case "DDTVENDITA"
                            Where = New Collections.Specialized.StringCollection
                            Where.Add("CHIAVE=" & Documento.AliasCodice)
                            If Not Utility.SetFlag(DBdata, DBdataTran, "dt_ddtven_head", NewStatoInvioTestata, "INVIATO", Where) = 1 Then Throw New Exception("er_dt_ddtvenditatestata_INVIATO")
                        Case "FATTURAVENDITA"
                            Where = New Collections.Specialized.StringCollection
                            Where.Add("CHIAVE=" & Documento.AliasCodice)
                            If Not Utility.SetFlag(DBdata, DBdataTran, "dt_fatven_head", NewStatoInvioTestata, "INVIATO", Where) = 1 Then Throw New Exception("er_dt_fatturevenditatestata_INVIATO")
                        Case "FATTURAPROFORMA"
                            Where = New Collections.Specialized.StringCollection
                            Where.Add("CHIAVE=" & Documento.AliasCodice)
                            If Not Utility.SetFlag(DBdata, DBdataTran, "dt_fatpro_head", NewStatoInvioTestata, "INVIATO", Where) = 1 Then Throw New Exception("er_dt_fattureproformatestata_INVIATO")
                        Case "PACKINGLIST"
                        Case "RANC"
                            Where = New Collections.Specialized.StringCollection
                            Where.Add("CHIAVE=" & Documento.AliasCodice)
                            If Not Utility.SetFlag(DBdata, DBdataTran, "dt_lotti_rapnc", NewStatoInvioTestata, "INVIATO", Where) = 1 Then Throw New Exception("er_dt_lotti_rapnc_INVIATO")
                        Case "PROOFOFDELIVERY"
                            Where = New Collections.Specialized.StringCollection
                            Where.Add("CHIAVE=" & Documento.AliasCodice)
                            If Not Utility.SetFlag(DBdata, DBdataTran, "dt_ddtven_pod", NewStatoInvioTestata, "INVIATO", Where) = 1 Then Throw New Exception("er_dt_ddtven_pod_INVIATO")
                        Case Else
                    End Select
                End If
            End If

            'ora setto lo stato invio su tutte le versioni del documento
            If NewStatoInvio = StatoInvioDocumento.Inviato OrElse _
               NewStatoInvio = StatoInvioDocumento.InviatoAltraVersione Then
                ' Runs only when a send is recorded. Every listed version whose STATOINVIO is N,
                ' V, Z or Y is set to the InviatoAltraVersione code, which is "Y" in the shared
                ' mapping above.
                Dim IdsVersioni As String = RecuperaListaCodiciVersioniDocumento(DBdata, DBdataTran, Documento)

                SqlProcedure = "UPDATE dt_arch"
                SqlProcedure &= " SET PWDATA=CURRENT_TIMESTAMP,"
                SqlProcedure &= " PWUTENTE=?,"
                SqlProcedure &= " PWPROGRAMMA=?,"
                SqlProcedure &= " STATOINVIO='" & ConvertiStatoInvio_DaEnumeratore_ACodice(StatoInvioDocumento.InviatoAltraVersione) & "'"
                SqlProcedure &= " WHERE CODICE IN('" & IdsVersioni.Replace(",", "','") & "')"
                ' Versions that are themselves in transit, queued or sent (T, C or I) keep their
                ' own state. For an Inviato call, the document's own row was just set to I, so
                ' this filter excludes it even if it appears in the list.
                SqlProcedure &= " AND STATOINVIO IN('N','V','Z','Y')"
                If DBdataTran Is Nothing Then
                    DbCommand = New OdbcCommand(SqlProcedure, DBdata)
                Else
                    DbCommand = New OdbcCommand(SqlProcedure, DBdata, DBdataTran)
                End If
                ' The parameters must be added in the same order as the two "?" placeholders,
                ' PWUTENTE and then PWPROGRAMMA, because ODBC binds them by position.
                DbCommand.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
                DbCommand.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
                ' Updating zero rows is accepted, since no other version may be in a state that
                ' can be changed. Only a negative result aborts.
                If DbCommand.ExecuteNonQuery < 0 Then Throw New Exception("er_VersioniDocumento")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that opens its own connection and transaction for the queue insert. It commits only
    ''' when the insert succeeds and rolls back otherwise.
    ''' </summary>
    Public Function InserisciInCodaXSettaStatoInvioDocumento(ByVal CodiceDoc As Integer, ByVal NewStatoInvio As StatoInvioDocumento) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not InserisciInCodaXSettaStatoInvioDocumento(DBData, DBDataTran, CodiceDoc, NewStatoInvio) Then Throw New Exception("er_InSerisciInCodaXSettaStatoInvioDocumento")

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)

            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function InserisciInCodaXSettaStatoInvioDocumento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceDoc As Integer, ByVal NewStatoInvio As StatoInvioDocumento) As Boolean
        Try
            Dim ProprietaDoc As FunzioniDocumentale.DocumentProperty = ProprietaDocumento(DBdata, DBdataTran, CodiceDoc)

            ' The error text includes the requested document code, so the log shows which document
            ' could not be loaded.
            If Not ProprietaDoc.Codice > 0 Then Throw New Exception("er_ProprietaDocumento_" & CodiceDoc)

            Return InserisciInCodaXSettaStatoInvioDocumento(DBdata, DBdataTran, ProprietaDoc, NewStatoInvio)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Does not change dt_arch. Instead it records the document code and the new state letter in
    ''' dt_arch_settastatoinvio_queue. The row is added with INUSE 0 and empty USERINUSE, PRGINUSE
    ''' and STATO fields.
    ''' </summary>
    Public Function InserisciInCodaXSettaStatoInvioDocumento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Documento As FunzioniDocumentale.DocumentProperty, ByVal NewStatoInvio As StatoInvioDocumento) As Boolean
        Try
            'ottengo il codice da settare
            Dim NewStatoInvioCodice As String = ConvertiStatoInvio_DaEnumeratore_ACodice(NewStatoInvio)
            Dim Sql As String = "INSERT INTO " & " dt_arch_settastatoinvio_queue(INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"

            Sql &= "CODICEDOCUMENTO,NEWSTATOINVIO) VALUES"
            ' The three "?" placeholders are bound by position as PWUTENTE, PWPROGRAMMA and DITTA.
            ' The parameters below must keep that order.
            Sql &= "(" & "0,'','',?,?,?,''," & _
                          Documento.Codice & ",'" & NewStatoInvioCodice & "')"
            Dim DbCommand As New OdbcCommand(Sql, DBdata, DBdataTran)
            DbCommand.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            DbCommand.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            DbCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim Righe As Integer = DbCommand.ExecuteNonQuery

            ' If no row was inserted, the method throws, so it returns False and the wrapper rolls
            ' back.
            If Not Righe > 0 Then Throw New Exception("ER_insert_dt_arch_settastatoinvio_queue")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


End Class
