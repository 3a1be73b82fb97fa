' Manages SEPA payment batches over ODBC: it deletes a batch, links or releases its due items
' through their KSEPA field, recomputes the batch total and regenerates its XML document in the
' archive. Each operation has two overloads. One opens its own connections and transactions, calls
' the other, then commits or rolls back. The other works on connections and transactions passed in
' by the caller, so steps can be chained in one unit of work; it logs errors and returns False or
' -1 instead of throwing. Removing items reuses the total calculation and, when no items remain,
' the batch deletion, all on the caller's transactions.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Partial Public Class FunzioniScadenziari


#Region "Funzioni di alto livello"

    ''' <summary>
    ''' Opens the company and archive databases, each with its own transaction, because deleting a
    ''' batch also deletes its archived document. Returns True only after both commits succeed.
    ''' </summary>
    Public Function EliminaDistintaSEPA(ByVal KSepa As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBArch As New OdbcConnection
        Dim TranData As OdbcTransaction = Nothing
        Dim TranArch As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBArch.ConnectionString = Login.DBArchivioString
            DBData.Open()
            DBArch.Open()
            TranData = DBData.BeginTransaction
            TranArch = DBArch.BeginTransaction
            ' The worker reports failure by returning False, so it is turned into an exception
            ' here to reach the rollback in the catch block.
            If EliminaDistintaSEPA(DBData, TranData, DBArch, TranArch, KSepa) = False Then Throw New Exception("er_EliminaDistintaSEPA_" & KSepa)
            TranData.Commit()
            ' Cleared after its commit so that, if the archive commit below fails, the catch block
            ' does not try to roll back a transaction that is already committed.
            TranData = Nothing
            TranArch.Commit()
            DBData.Close()
            DBArch.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If TranData IsNot Nothing Then TranData.Rollback()
            If TranArch IsNot Nothing Then TranArch.Rollback()
            Return False
        Finally
            ' Covers the exception path; on success both connections were already closed above.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBArch.State <> ConnectionState.Closed Then DBArch.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the batch header after deleting its archived document and releasing every linked due
    ''' item. Any failing step throws inside, is logged, and yields False, so the caller can roll
    ''' back both transactions.
    ''' </summary>
    Public Function EliminaDistintaSEPA(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBArch As OdbcConnection, ByRef DBArchTran As OdbcTransaction, ByVal KSepa As Integer) As Boolean
        Try

            If Login.validLicense = False Then Throw New Exception("er_validLicense")
            Dim oTestata As TestataSEPA = RecuperaTestataSEPA(DBData, DBDataTran, KSepa)
            ' A key of zero or less means the header was not found for this KSepa.
            If oTestata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataSEPA_" & KSepa)
            ' A batch flagged as paid can still be deleted, but only while no payment record
            ' exists for it.
            If oTestata.Pagato Then
                If RecuperaPagamentoSEPA(DBData, DBDataTran, KSepa).Chiave > 0 Then Throw New Exception("er_PresenzaPagamento_KSEPA:" & oTestata.Chiave)
            End If
            'Elimino il documento se presente
            If oTestata.KDoc > 0 Then
                Dim DocFunzioni As New FunzioniDocumentale(Login)
                ' The document is deleted through both connections, which is why this overload
                ' needs the archive connection and transaction.
                If DocFunzioni.EliminaFile(DBData, DBDataTran, DBArch, DBArchTran, oTestata.KDoc) = False Then Throw New Exception("er_EliminaFile_" & oTestata.KDoc)
            End If
            'Aggiorno le Scadenze collegate, sbloccand il campo ksepa
            'Recupero le scadenze
            Dim Lista As ArrayList = RecuperaListaScadenzeSEPA(DBData, DBDataTran, oTestata.Chiave)
            ' Nothing signals a read error; an empty list is valid and releases no items.
            If Lista Is Nothing Then Throw New Exception("er_RecuperaListaScadenzeSEPA_" & oTestata.Chiave)
            For Each elem As Scadenza In Lista
                ' Passing 0 clears KSEPA and sets PAGAMENTO back to 'N' (see AggiornaKSepaSuScad),
                ' so the item can join another batch.
                If AggiornaKSepaSuScad(DBData, DBDataTran, elem.Chiave, 0) = False Then Throw New Exception("er_AggiornaKSepaSuScad_" & elem.Chiave)
            Next
            Dim KeyCollection As New System.Collections.Specialized.StringCollection
            KeyCollection.Add("CHIAVE=" & oTestata.Chiave)
            ' Items are released before the header is removed, and exactly one header row must be
            ' deleted, otherwise the whole operation fails.
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_scad_sepa", KeyCollection, True) <> 1 Then Throw New Exception("er_DeleteRecord_KSEPA:" & oTestata.Chiave)
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the single-item update in its own transaction on the company database.
    ''' </summary>
    Public Function AggiornaKSepaSuScad(ByVal KScad As Integer, ByVal KSepa As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim TranData As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            TranData = DBData.BeginTransaction
            If AggiornaKSepaSuScad(DBData, TranData, KScad, KSepa) = False Then Throw New Exception("er_AggiornaKSepaSuScad_" & KScad & "_" & KSepa)
            TranData.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If TranData IsNot Nothing Then TranData.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Links a due item to batch KSepa or releases it. A positive KSepa sets PAGAMENTO='Z'. Zero or
    ''' negative sets 'N'. Example: KSepa=12 writes KSEPA=12, PAGAMENTO='Z'; KSepa=0 writes KSEPA=0,
    ''' PAGAMENTO='N'. The audit fields record the current time, user and program.
    ''' </summary>
    Public Function AggiornaKSepaSuScad(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KScad As Integer, ByVal KSepa As Integer) As Boolean
        Try
            Dim StrSql As String
            StrSql = "UPDATE dt_scad SET "
            StrSql = StrSql & " PWDATA=CURRENT_TIMESTAMP,"
            ' ODBC placeholders are bound by position, so the two parameters added below must stay
            ' in this order: user first, then program.
            StrSql = StrSql & " PWUTENTE=?,"
            StrSql = StrSql & " PWPROGRAMMA=?,"
            StrSql = StrSql & " KSEPA=" & KSepa & ","
            If KSepa > 0 Then
                StrSql = StrSql & " PAGAMENTO='Z'"
            Else
                StrSql = StrSql & " PAGAMENTO='N'"
            End If
            StrSql = StrSql & " WHERE CHIAVE = " & KScad
            Dim CmdSql As New OdbcCommand(StrSql, DBData, DBDataTran)
            ' Appending "" turns a Nothing value into an empty string before it is bound.
            CmdSql.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            CmdSql.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Exactly one row must change; zero means no due item has key KScad.
            If CmdSql.ExecuteNonQuery <> 1 Then Throw New Exception("er_AggiornaKSepaSuScad_" & KSepa)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wraps the total calculation in its own transaction. TotaleTransazioni and ListaFatt are
    ''' added to, not reset, so callers should pass 0 and an empty string.
    ''' </summary>
    Public Function CalcolaValoreSepa(ByVal DataSepa As Integer, ByVal ListaScad As String, ByRef TotaleTransazioni As Decimal, ByRef HashFatFor As Hashtable, ByRef ListaFatt As String, Optional ByVal IsEstero As Boolean = False) As Boolean
        Dim DBData As New OdbcConnection
        Dim TranData As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            TranData = DBData.BeginTransaction
            If CalcolaValoreSepa(DBData, TranData, DataSepa, ListaScad, TotaleTransazioni, HashFatFor, ListaFatt, IsEstero) = False Then Throw New Exception("er_CalcolaValoreSepa_" & ListaScad)
            TranData.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If TranData IsNot Nothing Then TranData.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Walks the comma-separated due-item keys. For each item it adds its signed amount, converted
    ''' to EUR when needed, to TotaleTransazioni and appends an invoice reference to ListaFatt. Any
    ''' missing item or zero exchange rate fails the whole call.
    ''' </summary>
    Public Function CalcolaValoreSepa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal DataSepa As Integer, ByVal ListaScad As String, ByRef TotaleTransazioni As Decimal, ByRef HashFatFor As Hashtable, ByRef ListaFatt As String, Optional ByVal IsEstero As Boolean = False) As Boolean
        Try

            Dim FunzioniFatturaFOR As New FunzioniFattureFornitore(Login)
            Dim oScadenza As New Scadenza
            Dim oFatturaF As New FunzioniFattureFornitore.TestataFatturaFornitore
            Dim Importo As Decimal = 0D
            ' Appending "" guards against Nothing before trimming and splitting on commas.
            For Each KeyScad As String In (ListaScad & "").Trim.ToString.Split(",")
                oScadenza = PrelevaScadenza(DBData, DBDataTran, KeyScad)
                If oScadenza.Chiave <= 0 Then Throw New Exception("er_PrelevaScadenza_" & KeyScad)
                Importo = oScadenza.Importo
                ' Items with causal ANT reduce the total. Example: an item of 100 plus an ANT item
                ' of 30, both in EUR, add 70.
                If (oScadenza.Causale & "").Trim = "ANT" Then Importo = Importo * -1
                ' With IsEstero, amounts are summed in their own currency with no conversion.
                If IsEstero Then
                    'Non devo convertire, passo l'importo in valuta estera
                    TotaleTransazioni += Importo
                Else
                    'Verifico la valuta e se non è in EUR faccio il cambio
                    If (oScadenza.Valuta & "").Trim.ToUpper = "EUR" Then
                        TotaleTransazioni += Importo
                    Else
                        Dim Cambio As Decimal = 0D
                        ' When the company currency is EUR, the rate is looked up from EUR to the
                        ' item's currency at the batch date. Otherwise it goes from the item's
                        ' currency to EUR, dated by the invoice date, else the due date, else
                        ' today as yyyyMMdd.
                        If (Login.ValutaAzienda & "").Trim.ToUpper = "EUR" Then
                            Utility.CambioValuta(DBData, DBDataTran, (Login.ValutaAzienda & "").Trim.ToUpper, oScadenza.Valuta, DataSepa, 1D, Cambio)
                        Else
                            If Utility.IsDate(oScadenza.DataFattura) Then
                                Utility.CambioValuta(DBData, DBDataTran, oScadenza.Valuta, "EUR", oScadenza.DataFattura, 1D, Cambio)
                            ElseIf Utility.IsDate(oScadenza.DataScadenza) Then
                                Utility.CambioValuta(DBData, DBDataTran, oScadenza.Valuta, "EUR", oScadenza.DataScadenza, 1D, Cambio)
                            Else
                                Utility.CambioValuta(DBData, DBDataTran, oScadenza.Valuta, "EUR", Date.Today.ToString("yyyyMMdd"), 1D, Cambio)
                            End If
                        End If
                        ' A zero rate means none was found, and it would also make the division
                        ' below fail.
                        If Cambio = 0D Then Throw New Exception("er_cambio")
                        ' The amount is divided by the rate. Example: 110 with a rate of 1.1 adds
                        ' 100 to the total.
                        TotaleTransazioni += (Importo / Cambio)
                    End If
                End If

                'Compongo la descrizione delle fatture collegate
                Dim DataFt As Date
                ' Invoice dates are stored as yyyyMMdd text and shown as dd/MM/yyyy. If the text
                ' does not parse, only the invoice number is written.
                If Date.TryParseExact(oScadenza.DataFattura & "", "yyyyMMdd", Nothing, Globalization.DateTimeStyles.None, DataFt) Then
                    ListaFatt += "Ft. " & oScadenza.NumeroFattura & " del " & DataFt.ToString("dd/MM/yyyy") & ","
                Else
                    ListaFatt += "Ft. " & oScadenza.NumeroFattura & ","
                End If

            Next
            ' Removes the trailing comma left by the last entry. TrimEnd drops every trailing
            ' comma, not just one.
            If (ListaFatt & "").Trim.EndsWith(",") Then ListaFatt = (ListaFatt & "").Trim.TrimEnd(",")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same two-database transaction pattern as EliminaDistintaSEPA, because removing the last
    ''' items deletes the batch and its archived document.
    ''' </summary>
    Public Function RimuoviScadDaSepa(ByVal KSepa As Integer, ByVal ListaScad As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBArch As New OdbcConnection
        Dim TranData As OdbcTransaction = Nothing
        Dim TranArch As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBArch.ConnectionString = Login.DBArchivioString
            DBData.Open()
            DBArch.Open()
            TranData = DBData.BeginTransaction
            TranArch = DBArch.BeginTransaction
            If RimuoviScadDaSepa(DBData, TranData, DBArch, TranArch, KSepa, ListaScad) = False Then Throw New Exception("er_RimuoviScadDaSepa_" & KSepa)
            TranData.Commit()
            TranData = Nothing
            TranArch.Commit()
            DBData.Close()
            DBArch.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If TranData IsNot Nothing Then TranData.Rollback()
            If TranArch IsNot Nothing Then TranArch.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBArch.State <> ConnectionState.Closed Then DBArch.Close()
        End Try
    End Function

    ''' <summary>
    ''' Releases the listed items from batch KSepa, then re-reads the keys still linked. If none
    ''' remain, it deletes the whole batch. Otherwise it recomputes the total and stores it on the
    ''' header together with KDOC=0.
    ''' </summary>
    Public Function RimuoviScadDaSepa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBArch As OdbcConnection, ByRef DBArchTran As OdbcTransaction, ByVal KSepa As Integer, ByVal ListaScad As String) As Boolean
        Try
            If Login.validLicense = False Then Throw New Exception("er_validLicense")
            Dim oTestata As TestataSEPA = RecuperaTestataSEPA(DBData, DBDataTran, KSepa)
            If oTestata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataSEPA_" & KSepa)
            'Sblocco le scadenze togliendole dalla distinta
            For Each KeyScad As String In ListaScad.Trim.Split(",")
                If AggiornaKSepaSuScad(DBData, DBDataTran, KeyScad, 0) = False Then Throw New Exception("er_AggiornaKSepaSuScad_" & KeyScad)
            Next
            'Recupero le altre Scadenze collegate e ricalcolo il totale
            'Le ricavo parsando la chiave sepa
            Dim ChiaveScadenzeSEPA As String = RecuperaListaChiaviScadenzeSEPA(DBData, DBDataTran, oTestata.Chiave)
            ' Nothing means the key list could not be read. This differs from an empty string,
            ' which means the batch has no items left.
            If ChiaveScadenzeSEPA Is Nothing Then Throw New Exception("er_RecuperaListaChiaviScadenzeSEPA_" & oTestata.Chiave)
            If ChiaveScadenzeSEPA IsNot Nothing AndAlso (ChiaveScadenzeSEPA & "").Trim = "" Then
                'Distinta SEPA senza scadenze, cancello tutto e procedo
                If EliminaDistintaSEPA(DBData, DBDataTran, DBArch, DBArchTran, oTestata.Chiave) = False Then Throw New Exception("er_EliminaDistintaSEPA_" & oTestata.Chiave)
            Else
                'Ricalcolo il totale delle scadenze e aggiorno anche eventuali modifiche al documento
                Dim oTotale As Decimal = 0D
                ' The batch's own date drives the conversion. IsEstero is not passed, so it
                ' defaults to False and non-EUR amounts are converted.
                Dim DataSepa As Integer = oTestata.Data
                Dim lHashFatFor As New Hashtable
                Dim ListaFat As String = ""
                If CalcolaValoreSepa(DBData, DBDataTran, DataSepa, ChiaveScadenzeSEPA, oTotale, lHashFatFor, ListaFat) = False Then Throw New Exception("er_CalcolaValoreSepa_" & oTestata.Chiave)
                'Aggiorno le info in distinta
                Dim Sql As String
                Sql = "UPDATE dt_scad_sepa SET "
                Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
                Sql = Sql & " PWUTENTE=?,"
                Sql = Sql & " PWPROGRAMMA=?,"
                ' KDOC is set to 0 because the stored document lists the old items;
                ' RigeneraDocSepa can produce and link a new one.
                Sql = Sql & " KDOC=" & 0 & ","
                ' The total is rounded to 6 decimals, and any decimal comma from the current
                ' culture becomes a point for the SQL literal. Example: 70.1234567 becomes
                ' 70.123457.
                Sql = Sql & " TOTALE=" & Math.Round(oTotale, 6).ToString.Replace(",", ".")
                Sql = Sql & " WHERE CHIAVE = " & oTestata.Chiave
                Dim CmdSql As New OdbcCommand(Sql, DBData, DBDataTran)
                CmdSql.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                CmdSql.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
                ' Exactly one header row must be updated, otherwise the caller rolls back the item
                ' releases as well.
                If CmdSql.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaSepa_" & KSepa)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses four connections: company data with a transaction, a second company connection for
    ''' reads, the system database, and the archive with a transaction. Returns the new document
    ''' key, or -1 after rolling back.
    ''' </summary>
    Public Function RigeneraDocSepa(ByVal KSepa As Integer) As Integer
        Dim DBData As New OdbcConnection
        Dim DBDataRead As New OdbcConnection
        Dim DBSys As New OdbcConnection
        Dim DBArch As New OdbcConnection
        Dim TranData As OdbcTransaction = Nothing
        Dim TranDoc As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBDataRead.ConnectionString = Login.DBAziendaString
            DBSys.ConnectionString = Login.DBString
            DBArch.ConnectionString = Login.DBArchivioString
            DBData.Open()
            DBDataRead.Open()
            DBSys.Open()
            DBArch.Open()
            TranData = DBData.BeginTransaction
            TranDoc = DBArch.BeginTransaction
            Dim KDoc As Integer = RigeneraDocSepa(DBData, TranData, DBDataRead, DBSys, DBArch, TranDoc, KSepa)
            ' The worker signals failure with a key of zero or less, which is turned into an
            ' exception here to reach the rollback.
            If KDoc <= 0 Then Throw New Exception("er_RigeneraDocSepa_" & KSepa)
            TranData.Commit()
            ' Cleared after commit for the same reason as in EliminaDistintaSEPA: a failing
            ' archive commit must not trigger a rollback of committed data.
            TranData = Nothing
            TranDoc.Commit()
            DBData.Close()
            DBDataRead.Close()
            DBSys.Close()
            DBArch.Close()
            Return KDoc
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If TranData IsNot Nothing Then TranData.Rollback()
            If TranDoc IsNot Nothing Then TranDoc.Rollback()
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
            If DBArch.State <> ConnectionState.Closed Then DBArch.Close()
        End Try

    End Function

    ''' <summary>
    ''' Builds the batch's XML content, saves it as a new archived file, and writes the new key into
    ''' the header's KDOC. Returns that key, or -1 on any failure.
    ''' </summary>
    Public Function RigeneraDocSepa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, ByRef DBSys As OdbcConnection, ByRef DBArch As OdbcConnection, ByRef DBArchTran As OdbcTransaction, ByVal KSepa As Integer) As Integer
        Try
            If Login.validLicense = False Then Throw New Exception("er_validLicence")
            Dim oTestata As TestataSEPA = RecuperaTestataSEPA(DBData, DBDataTran, KSepa)
            If oTestata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataSEPA_" & KSepa)
            'Rigenero il documento e lo salvo ancora in archivio, anche se già presente lo sovrascrivo
            Dim StrFile As String = GeneraFileDistintaSEPA_Pagamento(DBDataRead, DBSys, oTestata.Banca, oTestata.Data, RecuperaListaChiaviScadenzeSEPA(DBDataRead, oTestata.Chiave), oTestata.Totale, "", "", oTestata.ModRagg)
            ' Empty content means generation failed, so nothing is saved.
            If (StrFile & "").Trim = "" Then Throw New Exception("er_GeneraFileDistintaSEPA_Pagamento_" & oTestata.Chiave)
            'Crea un file in PAR
            Dim DocFunzioni As New FunzioniDocumentale(Login)
            ' The file goes in the attachments path under SEPA for the year of the batch date. Its
            ' name carries the current date and time down to the second, so each regeneration gets
            ' a new file name.
            Dim NomeFile As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PathAllegati, "SEPA", "", "", Date.ParseExact(oTestata.Data, "yyyyMMdd", New Globalization.DateTimeFormatInfo).Year, "") & "SEPA_" & Date.Now.ToString("yyyyMMdd_HHmmss") & ".xml"
            Dim KDoc As Integer
            ' The file is saved through both transactions and tagged with the batch key. A key of
            ' zero or less means the save failed.
            KDoc = DocFunzioni.SalvaFile(DBData, DBDataTran, DBArch, DBArchTran, NomeFile, StrFile, 0, "Distinta SEPA " & oTestata.Chiave & " del " & oTestata.Data, _
                                                 "SEPA", oTestata.Chiave, "SEPA", oTestata.Chiave, "", 0, "xml", oTestata.Data, FunzioniDocumentale.TipoPercorso.Relativo, 0, "", 0)
            If KDoc <= 0 Then Throw New Exception("er_SalvaFile")
            ' Links the new document to the header; exactly one row must change.
            Dim Sql As String = "UPDATE dt_scad_sepa SET KDOC = " & KDoc & " WHERE CHIAVE = " & oTestata.Chiave
            Dim CmdSql As New OdbcCommand(Sql, DBData, DBDataTran)
            If CmdSql.ExecuteNonQuery <> 1 Then Throw New Exception("er_LegaDocSEPA_" & oTestata.Chiave)
            Return KDoc
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Opens a transactional company connection and a second company connection for reads, then
    ''' commits only if marking the batch's items as paid succeeds.
    ''' </summary>
    Public Function ImpostaPagatoScadenzeSepa(ByVal KSepa As Integer, ByVal DataReg As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataRead As New OdbcConnection
        Dim TranData As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()
            TranData = DBData.BeginTransaction
            ' A False result becomes an exception so the catch block rolls back the transaction.
            If ImpostaPagatoScadenzeSepa(DBData, TranData, DBDataRead, KSepa, DataReg) = False Then Throw New Exception("er_ImpostaPagatoScadenzeSepa_" & KSepa)
            TranData.Commit()
            DBData.Close()
            DBDataRead.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If TranData IsNot Nothing Then TranData.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
        End Try

    End Function

#End Region


End Class
