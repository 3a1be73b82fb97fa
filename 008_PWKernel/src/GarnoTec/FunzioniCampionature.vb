' Maintains opportunity rows in dt_camp_nopp and their expense rows in dt_camp_nopp_spi over ODBC:
' updating, deleting with dependants, changing state, reading the highest revision, and reading or
' inserting expenses. Most operations come as overload sets. The public one without a connection
' opens its own from Login.DBAziendaString, starts a transaction where it writes, delegates, and
' commits or rolls back. The overload taking the caller's connection and transaction leaves the
' final commit to the caller, so several steps can share one transaction. Failures are logged
' through Utility.LogRecord and reported as False, Nothing or -1 rather than thrown.
Imports PWKernel
Imports System.IO
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Imports System.Math
Imports System.Collections.Specialized

Namespace Global.PWKernel
Partial Public Class FunzioniCampionature


#Region "DATI GENERALI OPPORTUNITA'"
    ''' <summary>
    ''' Overwrites every editable column of the opportunity row matching Chiave inside the caller's
    ''' transaction, without committing or rolling back. Returns True only when exactly one row was
    ''' updated; otherwise it logs and returns False.
    ''' </summary>
    Public Function ModificaOpportunita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer, Utente As String, Responsabile As String, UtenteCreazione As String, DataCreazione As Integer, NumOpp As Integer, DataOpp As Integer, StatoNOpp As StatoNopp, Revisione As Integer, UnitaProd As String, Ufficio As String, Applicazione As String, Prodotto As String, ClienteRich As String, ClienteFin As String, ContattoRich As Integer, ContattoFin As Integer, ConsegnaPrev As String, NoteClie As String, TipoProd As String, RifProdEsist As String, NoteProd As String, _
    QtaPrevPrimoOrd As Decimal, QtaPrevAnnua As Decimal, CadCons As String, PrezzoTarget As Decimal, AttConcorrenza As String, MacchinariClie As MacchinariClie, _
    CompMercato As ComportamentoMercato, NoteMercato As String, DescProdTecnico As String, DescProgetto As String, _
   CostoTot As Decimal, Pmv As Decimal, Roi As Decimal, Fattibilita As Boolean, MotivoFatt As String, _
   DataFinale As Integer, ControlloGestione As String, DirIndustr As String, DirTecnico As String) As Boolean

        Try
            ' The existence check comes first so a missing key gets its own logged message; a
            ' returned Chiave of zero or less is treated as not found.
            If RecuperaOpportunita(DBdata, DBdataTran, Chiave).Chiave <= 0 Then Throw New Exception("er_Recuperaopportunita_" & Chiave)

            Dim Query As String = "UPDATE dt_camp_nopp SET"
            ' These three columns are filled from the server timestamp and the current Login
            ' values, not from the parameters.
            Query += " PWDATA=CURRENT_TIMESTAMP,"
            Query += " PWUTENTE='" & Login.Utente & "',"
            Query += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' Appending "" turns a Nothing argument into an empty string before Trim, and the
            ' value goes through Utility.ValidateString in FreeText mode before being quoted;
            ' every text column below follows the same pattern.
            Query += " UTENTE='" & Utility.ValidateString(CStr(Utente & "").Trim, MatchType.FreeText) & "',"
            Query += " RESPONSABILE='" & Utility.ValidateString(CStr(Responsabile & "").Trim, MatchType.FreeText) & "',"
            Query += " UTENTECREAZIONE='" & Utility.ValidateString(CStr(UtenteCreazione & "").Trim, MatchType.FreeText) & "',"
            Query += " DATACREAZIONE=" & DataCreazione & ","
            Query += " NUMOPP=" & NumOpp & ","
            Query += " DATAOPP=" & DataOpp & ","
            ' StatoNOpp, and further down MacchinariClie and CompMercato, are enum values and are
            ' concatenated into the SQL as their numeric values.
            Query += " STATONOPP=" & StatoNOpp & ","
            Query += " REVISIONE=" & Revisione & ","
            Query += " UNITAPROD='" & Utility.ValidateString(CStr(UnitaProd & "").Trim, MatchType.FreeText) & "',"
            Query += " UFFICIO='" & Utility.ValidateString(CStr(Ufficio & "").Trim, MatchType.FreeText) & "',"
            Query += " APPLICAZIONE='" & Utility.ValidateString(CStr(Applicazione & "").Trim, MatchType.FreeText) & "',"
            Query += " PRODOTTO='" & Utility.ValidateString(CStr(Prodotto & "").Trim, MatchType.FreeText) & "',"
            Query += " CLIENTERICH='" & Utility.ValidateString(CStr(ClienteRich & "").Trim, MatchType.FreeText) & "',"
            Query += " CLIENTEFIN='" & Utility.ValidateString(CStr(ClienteFin & "").Trim, MatchType.FreeText) & "',"
            Query += " CONTATTORICH=" & ContattoRich & ","
            Query += " CONTATTOFIN=" & ContattoFin & ","
            Query += " CONSEGNAPREVISTA='" & Utility.ValidateString(CStr(ConsegnaPrev & "").Trim, MatchType.FreeText) & "',"
            Query += " NOTECLIENTE='" & Utility.ValidateString(CStr(NoteClie & "").Trim, MatchType.FreeText) & "',"
            Query += " TIPOPRODOTTO='" & Utility.ValidateString(CStr(TipoProd & "").Trim, MatchType.FreeText) & "',"
            Query += " RIFPRODESIST='" & Utility.ValidateString(CStr(RifProdEsist & "").Trim, MatchType.FreeText) & "',"
            Query += " NOTEPROD='" & Utility.ValidateString(CStr(NoteProd & "").Trim, MatchType.FreeText) & "',"
            ' Decimals are rounded to six places and commas are swapped for dots, so a
            ' comma-decimal culture still yields a valid SQL number: 2.1234567 rounds to 2.123457,
            ' prints as "2,123457" and is written as 2.123457.
            Query += " QTAPREVPRIMOORD=" & Round(QtaPrevPrimoOrd, 6).ToString.Replace(",", ".") & ","
            Query += " QTAPREVANNUA=" & Round(QtaPrevAnnua, 6).ToString.Replace(",", ".") & ","
            Query += " CADCONSEGNE='" & Utility.ValidateString(CStr(CadCons & "").Trim, MatchType.FreeText) & "',"
            Query += " PREZZOTARGET=" & Round(PrezzoTarget, 6).ToString.Replace(",", ".") & ","
            Query += " ATTCONCORRENZA='" & Utility.ValidateString(CStr(AttConcorrenza & "").Trim, MatchType.FreeText) & "',"
            Query += " MACCHINARICLIE=" & MacchinariClie & ","
            Query += " COMPMERCATO=" & CompMercato & ","
            Query += " NOTEMERCATO='" & Utility.ValidateString(CStr(NoteMercato & "").Trim, MatchType.FreeText) & "',"
            Query += " DESCPRODTEC='" & Utility.ValidateString(CStr(DescProdTecnico & "").Trim, MatchType.FreeText) & "',"
            Query += " DESCPROGETTO='" & Utility.ValidateString(CStr(DescProgetto & "").Trim, MatchType.FreeText) & "',"
            Query += " COSTOTOTALE=" & Round(CostoTot, 6).ToString.Replace(",", ".") & ","
            Query += " PMV=" & Round(Pmv, 6).ToString.Replace(",", ".") & ","
            Query += " ROI=" & Round(Roi, 6).ToString.Replace(",", ".") & ","
            ' Fattibilita is stored as the integer returned by Utility.Convert_BooleanToInt, not
            ' as a SQL boolean.
            Query += " FATTIBILITA=" & Utility.Convert_BooleanToInt(Fattibilita) & ","
            Query += " MOTIVOFATT='" & Utility.ValidateString(CStr(MotivoFatt & "").Trim, MatchType.FreeText) & "',"
            Query += " DATAFINALE=" & DataFinale & ","
            Query += " CONTRGESTIONE='" & Utility.ValidateString(CStr(ControlloGestione & "").Trim, MatchType.FreeText) & "',"
            Query += " DIRINDU='" & Utility.ValidateString(CStr(DirIndustr & "").Trim, MatchType.FreeText) & "',"
            Query += " DIRTECNICO='" & Utility.ValidateString(CStr(DirTecnico & "").Trim, MatchType.FreeText) & "'"
            Query += " WHERE CHIAVE=" & Chiave

            Dim Comma As OdbcCommand = New OdbcCommand(Query, DBdata, DBdataTran)
            ' Zero rows, for example when the key vanished after the check, or more than one row
            ' both count as failure; the change stays in the caller's transaction for the caller
            ' to roll back.
            If Comma.ExecuteNonQuery() <> 1 Then
                Throw New Exception("ER_Updateopportunita")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    'Cancellazione opportunita'
    Public Function EliminaOpportunita(Chiave As Integer) As Boolean
        ' Standalone entry point: it owns the company-database connection and transaction, so the
        ' whole cascade commits or rolls back together on that database.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()


            If Not EliminaOpportunita(DBdata, DBdataTran, Chiave) Then
                Throw New Exception("er_EliminaOpportunita_" & Chiave)
            End If


            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, so a rollback is
            ' attempted only once a transaction exists.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            ' A State other than 0 means the connection is not Closed; on the normal path it was
            ' already closed, so this acts only when an exception left it open.
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes an opportunity and its dependants in the caller's company transaction. It also opens
    ''' its own archive-database connection and transaction, which attachment removal needs.
    ''' Expenses, attachments and comments are removed before the dt_camp_nopp row. The archive
    ''' transaction is committed only after that row's delete succeeds. Any failure rolls back the
    ''' archive work, logs and returns False, and the company transaction is left to the caller.
    ''' </summary>
    Public Function EliminaOpportunita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef Chiave As Integer) As Boolean
        Dim DBarchivio As New OdbcConnection
        Dim DBarchivioTran As OdbcTransaction = Nothing

        Try
            DBarchivio.ConnectionString = Login.DBArchivioString
            DBarchivio.Open()
            DBarchivioTran = DBarchivio.BeginTransaction()

            'MODIFICA 25/02/2014
            '-Prima di cancellare l'opportunita', vengono annullate tutte le varazioni dovute alle spese

            'SPESE
            For Each Riga As DictionaryEntry In RecuperaSpesaOpportunita_DaChiaveOpportunita(DBdata, DBdataTran, Chiave)
                ' Keys of the returned Hashtable are expense CHIAVE values. If the lookup fails it
                ' returns Nothing, the For Each throws, and the method returns False.
                If Not EliminaSpesa(DBdata, DBdataTran, Riga.Key) Then
                    Throw New Exception("er_EliminaSpesa_" & Riga.Key)
                End If
            Next

            'ALLEGATI
            Dim RecuperaAllegati As List(Of AllegatoOpportunita) = RecuperaAllegatiOpportunita(DBdata, DBdataTran, Chiave, Nothing)
            For Each Allegato As AllegatoOpportunita In RecuperaAllegati
                ' Attachments are removed through both connections, which is why the archive
                ' connection is opened before any deletion starts.
                If Not EliminaAllegatoopportunita(DBdata, DBdataTran, DBarchivio, DBarchivioTran, Allegato.Chiave) Then
                    Throw New Exception("er_EliminaAllegatoopportunita_" & Allegato.Chiave)
                End If
            Next

            'COMMENTI
            Dim RecuperaCommenti As ArrayList = RecuperaCommentiOpportunita(DBdata, DBdataTran, Chiave, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            For Each Commento As FunzioniCommenti.Nota In RecuperaCommenti
                ' Comments are read in TextBox mode, but only each note's Chiave is used here.
                If Not EliminaCommentoOpportunita(DBdata, DBdataTran, Commento.Chiave) Then
                    Throw New Exception("er_EliminaCommentoOpportunita_" & Commento.Chiave)
                End If
            Next

            'DATI OPPORTUNITA'
            Dim Condizione As New StringCollection
            Condizione.Add("CHIAVE=" & Chiave)
            ' The count from DeleteRecord must be exactly 1. Any other value, including 0 when the
            ' row is already gone, aborts and rolls back the archive work.
            If Not Utility.DeleteRecord(DBdata, DBdataTran, "dt_camp_nopp", Condizione, True) = 1 Then
                Throw New Exception("er_EliminaOpportunita_" & Chiave)
            End If


            ' Because this commit comes after every deletion step, archive changes persist only
            ' when all of them succeeded.
            DBarchivioTran.Commit()
            DBarchivio.Close()
            Return True
        Catch ex As Exception
            If DBarchivioTran IsNot Nothing Then DBarchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBarchivio.State <> 0 Then DBarchivio.Close()
        End Try
    End Function
#End Region

#Region "REVISIONI"
    ''' <summary>
    ''' Reads on a fresh connection with no transaction. Returns the highest REVISIONE for the
    ''' opportunity number, 0 when there are none, and -1 on any error.
    ''' </summary>
    Public Function RecuperaMaxRevisioneOpportunita(NumeroOpportunita As Integer) As Integer
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Revisione As Integer
            Dim DBdataTran As OdbcTransaction = Nothing
            ' The Integer number is passed to the overload that takes it as a String and is parsed
            ' back there.
            Revisione = RecuperaMaxRevisioneOpportunita(DBdata, DBdataTran, NumeroOpportunita)
            DBdata.Close()

            Return Revisione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' For callers that hold an open connection but no transaction.
    ''' </summary>
    Public Function RecuperaMaxRevisioneOpportunita(ByRef DBdata As OdbcConnection, NumeroOpportunita As String) As Integer
        Try
            Return RecuperaMaxRevisioneOpportunita(DBdata, Nothing, NumeroOpportunita)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Takes MAX(REVISIONE) over rows with this NUMOPP whose DITTA is empty or equals
    ''' Login.Azienda. A non-numeric NumeroOpportunita makes Integer.Parse throw and yields -1, so
    ''' callers must tell -1 (error) apart from 0 (no rows).
    ''' </summary>
    Public Function RecuperaMaxRevisioneOpportunita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, NumeroOpportunita As String) As Integer
        Try
            Dim Revisione As Integer = 0
            Dim Query As String = "SELECT MAX(REVISIONE) FROM dt_camp_nopp WHERE (DITTA='' OR DITTA='" & Login.Azienda & "') AND NUMOPP=" & Integer.Parse(NumeroOpportunita)

            Dim Comma As OdbcCommand = Nothing
            ' The command is bound to a transaction only when one is supplied, so the same code
            ' serves standalone reads and reads inside a caller's transaction.
            If DBdataTran Is Nothing Then
                Comma = New OdbcCommand(Query, DBdata)
            Else
                Comma = New OdbcCommand(Query, DBdata, DBdataTran)
            End If
            Dim Risultato = Comma.ExecuteScalar()
            ' MAX over no matching rows returns a single NULL, seen as DBNull, so Revisione stays
            ' 0; with revisions 0, 1 and 3 stored, the result is 3.
            If Risultato IsNot Nothing AndAlso Risultato IsNot DBNull.Value AndAlso (Risultato & "").trim() <> "" Then
                Revisione = Integer.Parse(Risultato)
            End If

            Return Revisione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
#End Region


#Region "STATO"
    ''' <summary>
    ''' Runs the state change in its own transaction and commits only when the inner call returns
    ''' True.
    ''' </summary>
    Public Function CambiaStatoOpportunita(Chiave As Integer, StatoOportunita As StatoNopp) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()


            If Not CambiaStatoOpportunita(DBdata, DBdataTran, Chiave, StatoOportunita) Then
                Throw New Exception("Er_Edit")
            End If


            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Confirms the opportunity exists, then writes StatoOportunita into STATONOPP through
    ''' Utility.SetFlag for the row matching Chiave. A count other than 1 from SetFlag counts as
    ''' failure. It works in the caller's transaction and does not commit.
    ''' </summary>
    Public Function CambiaStatoOpportunita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer, StatoOportunita As StatoNopp) As Boolean
        Try
            If RecuperaOpportunita(DBdata, DBdataTran, Chiave).Chiave <= 0 Then Throw New Exception("er_RecuperaOpportunita_" & Chiave)

            Dim Codizione As New StringCollection
            Codizione.Add("CHIAVE =" & Chiave)
            If Utility.SetFlag(DBdata, DBdataTran, "dt_camp_nopp", StatoOportunita, "STATONOPP", Codizione) <> 1 Then Throw New Exception("er_CambiaStatoOpportunita_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region


#Region "SPESE"
    ''' <summary>
    ''' Maps the row the enumerator currently points at, so callers must call MoveNext and get True
    ''' first. A NULL DATA leaves Data at its default. A NULL in any other column makes the
    ''' conversion throw, and the method logs and returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturaSpesaInvestimento(RigheDati As IEnumerator(Of DataRow)) As SpesaOpportunita
        Try
            Dim Spesa As New SpesaOpportunita
            Spesa.Chiave = CInt(RigheDati.Current("CHIAVE"))
            Spesa.ChiaveOpportunita = CInt(RigheDati.Current("CHIAVEOPPORTUNITA"))
            Spesa.CodiceSpesa = CStr(RigheDati.Current("CODSPESA"))
            If Not RigheDati.Current("DATA") Is DBNull.Value Then Spesa.Data = CInt(RigheDati.Current("DATA"))
            Spesa.ValoreValuta = CDec(RigheDati.Current("VALOREVALUTA"))
            Spesa.Valuta = CStr(RigheDati.Current("VALUTA"))
            Spesa.Cambio = CDec(RigheDati.Current("CAMBIO"))
            Spesa.ValoreEuro = CDec(RigheDati.Current("VALOREEURO"))

            Return Spesa
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads one expense by its own CHIAVE on a fresh connection with no transaction.
    ''' </summary>
    Public Function RecuperaSpesaOpportunita(Chiave As Integer) As SpesaOpportunita
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Spesa As SpesaOpportunita
            Dim DBdataTran As OdbcTransaction = Nothing
            Spesa = RecuperaSpesaOpportunita(DBdata, DBdataTran, Chiave)
            DBdata.Close()

            Return Spesa
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaSpesaOpportunita(ByRef DBdata As OdbcConnection, Chiave As Integer) As SpesaOpportunita
        Try
            Return RecuperaSpesaOpportunita(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' If no row matches, the freshly created SpesaOpportunita is returned, while Nothing means an
    ''' error. The loop overwrites Spesa, so if several rows matched only the last would be kept.
    ''' </summary>
    Public Function RecuperaSpesaOpportunita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer) As SpesaOpportunita
        Try
            Dim Query As String = "SELECT * FROM dt_camp_nopp_spi WHERE CHIAVE=" & Chiave
            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Query, Nothing)
            ' A Nothing enumerator is turned into an exception so the failing query text ends up
            ' in the log.
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Query)

            Dim Spesa As New SpesaOpportunita
            While RigheDati.MoveNext()
                Spesa = RiempiStrutturaSpesaInvestimento(RigheDati)
            End While

            Return Spesa
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Standalone variant returning every expense of one opportunity, or Nothing on error.
    ''' </summary>
    Public Function RecuperaSpesaOpportunita_DaChiaveOpportunita(ChiaveOpportunita As Integer) As Hashtable
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Spese As Hashtable
            Dim DBdataTran As OdbcTransaction = Nothing
            Spese = RecuperaSpesaOpportunita_DaChiaveOpportunita(DBdata, DBdataTran, ChiaveOpportunita)
            DBdata.Close()

            Return Spese
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaSpesaOpportunita_DaChiaveOpportunita(ByRef DBdata As OdbcConnection, ChiaveOpportunita As Integer) As Hashtable
        Try
            Return RecuperaSpesaOpportunita_DaChiaveOpportunita(DBdata, Nothing, ChiaveOpportunita)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Collects every expense row of the opportunity in a Hashtable keyed by the row's CHIAVE, with
    ''' the mapped SpesaOpportunita as value. No rows give an empty table, and an error gives
    ''' Nothing.
    ''' </summary>
    Public Function RecuperaSpesaOpportunita_DaChiaveOpportunita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveOpportunita As Integer) As Hashtable
        Try
            Dim Query As String = "SELECT * FROM dt_camp_nopp_spi WHERE CHIAVEOPPORTUNITA=" & ChiaveOpportunita
            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Query, Nothing)
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Query)

            Dim Spese As New Hashtable
            While RigheDati.MoveNext()
                ' A value may be Nothing if its row fails to map. A repeated CHIAVE would make Add
                ' throw, and the whole call would then return Nothing.
                Spese.Add(RigheDati.Current("CHIAVE"), RiempiStrutturaSpesaInvestimento(RigheDati))
            End While

            Return Spese
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts one expense in its own transaction: it delegates to the overload that takes the
    ''' connection and transaction, commits only when that returns True, and otherwise rolls back
    ''' and returns False.
    ''' </summary>
    Public Function InserisciSpesaOpportunita(ChiaveOpportunita As Integer, CodiceSpesa As String, Data As Integer, ValoreValuta As Decimal, Valuta As String, Cambio As Decimal, ValoreEuro As Decimal) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()


            If Not InserisciSpesaOpportunita(DBdata, DBdataTran, ChiaveOpportunita, CodiceSpesa, Data, ValoreValuta, Valuta, Cambio, ValoreEuro) Then
                Throw New Exception("Er_Insert")
            End If


            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function
#End Region

End Class
End Namespace
