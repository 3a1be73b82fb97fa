' Manages promotional campaign detail rows in dt_promo_dett, their quantity tiers and the free
' gadgets attached to each tier. Most operations come in pairs. One overload takes only keys: it
' opens a connection from Login.DBAziendaString, begins a transaction, calls the overload that
' takes a connection and transaction, then commits or rolls back. The inner overloads catch
' exceptions, log them and report failure as False or -1, so several of them can be chained inside
' one caller-owned transaction. Detail-level delete, cancel and restore work through every tier of
' the detail, and tier delete and cancel work through that tier's gadgets, so one failure makes
' the wrapper roll back the whole set.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniCampagnePromozionali

#Region "Dettaglio campagna promozionale"
    ''' <summary>
    ''' Rewrites the detail-level columns and the audit columns PWDATA, PWUTENTE and PWPROGRAMMA on
    ''' every row whose CHIAVEDETTAGLIO matches, leaving the tier pricing columns alone. It runs in
    ''' the caller's transaction and never commits. A detail can own several tier rows, so any
    ''' update count of one or more is success. Zero rows throws inside the Try, which is logged and
    ''' returned as False.
    ''' </summary>
    Public Function ModificaDettaglioCampagna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDettaglio As Integer, _
                                        ByVal TipoElemento As String, _
                                        ByVal CodiceElemento As String, ByVal CategoriaElemento As String, ByVal ListaElementi As Integer, _
                                        ByVal CodiceProdotto As String, ByVal Imballi As Boolean, ByVal Associazioni As String) As Boolean
        Try
            Dim StrSQL As String

            StrSQL = "UPDATE dt_promo_dett"
            StrSQL += " SET PWDATA=CURRENT_TIMESTAMP,"
            ' Single quotes are doubled so the user and program names stay inside their SQL
            ' literals; for example a'b is written as 'a''b'.
            StrSQL += " PWUTENTE='" & Replace(Login.Utente, "'", "''") & "',"
            StrSQL += " PWPROGRAMMA='" & Replace(Login.ApplicazioneDelTab, "'", "''") & "',"
            ' Each text value goes through Utility.ValidateString with MatchType.IsEqual before it
            ' is placed between quotes.
            StrSQL += " CODICEENTITA='" & Utility.ValidateString(CodiceElemento, MatchType.IsEqual) & "',"
            StrSQL += " TIPOENTITA='" & Utility.ValidateString(TipoElemento, MatchType.IsEqual) & "',"
            StrSQL += " CATEGORIAELEMENTO='" & Utility.ValidateString(CategoriaElemento, MatchType.IsEqual) & "',"
            ' Joining a one-element array returns Associazioni as it stands, so the column
            ' receives the caller's string in its given format.
            StrSQL += " ASSOCIAZIONI='" & Utility.ValidateString(String.Join(",", New String() {Associazioni}), MatchType.IsEqual) & "',"
            ' ListaElementi is an Integer, so it is concatenated without quotes; for example 3
            ' gives LISTAELEMENTI=3.
            StrSQL += " LISTAELEMENTI=" & ListaElementi & ","
            StrSQL += " CODICEPRODOTTO='" & Utility.ValidateString(CodiceProdotto, MatchType.IsEqual) & "',"
            ' The Boolean is written as the integer that Utility.Convert_BooleanToInt returns for
            ' it, with no quotes.
            StrSQL += " IMBALLI=" & Utility.Convert_BooleanToInt(Imballi)
            StrSQL += " WHERE CHIAVEDETTAGLIO=" & ChiaveDettaglio

            ' ExecuteNonQuery returns the affected row count. The key is appended to the message,
            ' so a miss on key 42 logs er_ModificaDettaglioCampagna_Dati_42.
            If (New OdbcCommand(StrSQL, DBdata, DBdataTran).ExecuteNonQuery() < 1) Then Throw New Exception("er_ModificaDettaglioCampagna_Dati_" & ChiaveDettaglio)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Deletes every tier of one detail in a transaction of its own. Returns True only when the
    ''' inner overload succeeds and the commit goes through.
    ''' </summary>
    Public Function EliminaDettaglioCampagna(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.Open()
            ' The transaction is assigned only after Open succeeds. If Open fails, DBdataTran is
            ' still Nothing and the catch skips the rollback.
            DBdataTran = DBdata.BeginTransaction

            ' The inner overload reports failure as False instead of throwing, so this throw is
            ' what routes control to the rollback.
            If Not EliminaDettaglioCampagna(DBdata, DBdataTran, Chiave) Then Throw New Exception("er_EliminaDettaglioCampagna")

            DBdataTran.Commit()
            ' Closed on the success path. The Finally block closes again only if the state is
            ' still not Closed, so there is no second Close.
            DBdata.Close()

            Return True
            
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' Undoes any tier and gadget deletions already done inside this transaction before the
            ' failure.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            ' Runs on every path, including a failed Open or a failed Rollback, so the connection
            ' is never left open.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes, one at a time, each tier that RecuperaScaglioniDettaglioCampagna returns for the
    ''' detail key. An empty list returns True without touching the database. If the list is
    ''' Nothing, For Each throws, and the method logs and returns False.
    ''' </summary>
    Public Function EliminaDettaglioCampagna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim ListaScaglioni As ArrayList = RecuperaScaglioniDettaglioCampagna(DBdata, DBdataTran, Chiave)

            ' The first tier that fails stops the loop. Tiers deleted before it are undone only
            ' when the caller rolls back the shared transaction.
            For Each Scaglione As DettaglioCampagna In ListaScaglioni
                If Not EliminaScaglioneDettaglioCampagna(DBdata, DBdataTran, Scaglione.Chiave) Then Throw New Exception("er_EliminaScaglioneDettaglioCampagna")
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Cancels every tier of one detail in its own transaction, with the same open, commit and
    ''' rollback pattern as the delete wrapper.
    ''' </summary>
    Public Function AnnullaDettaglioCampagna(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not AnnullaDettaglioCampagna(DBdata, DBdataTran, Chiave) Then Throw New Exception("er_AnnullaDettaglioCampagna")

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Cancels each tier of the detail through AnnullaScaglioneDettaglioCampagna, which also
    ''' cancels that tier's gadgets. An empty tier list returns True, and the first failure returns
    ''' False.
    ''' </summary>
    Public Function AnnullaDettaglioCampagna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim ListaScaglioni As ArrayList = RecuperaScaglioniDettaglioCampagna(DBdata, DBdataTran, Chiave)

            For Each Scaglione As DettaglioCampagna In ListaScaglioni
                If Not AnnullaScaglioneDettaglioCampagna(DBdata, DBdataTran, Scaglione.Chiave) Then Throw New Exception("er_AnnullaScaglioneDettaglioCampagna")
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Restores every tier of one detail in its own transaction, committing only when every tier is
    ''' restored.
    ''' </summary>
    Public Function RipristinaDettaglioCampagna(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not RipristinaDettaglioCampagna(DBdata, DBdataTran, Chiave) Then Throw New Exception("er_RipristinaDettaglioCampagna")

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Restores each tier returned for the detail key. The first failure is logged and returned as
    ''' False, and rolling back the tiers already restored is left to the caller.
    ''' </summary>
    Public Function RipristinaDettaglioCampagna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim ListaScaglioni As ArrayList = RecuperaScaglioniDettaglioCampagna(DBdata, DBdataTran, Chiave)

            For Each Scaglione As DettaglioCampagna In ListaScaglioni
                If Not RipristinaScaglioneDettaglioCampagna(DBdata, DBdataTran, Scaglione.Chiave) Then Throw New Exception("er_RipristinaScaglioneDettaglioCampagna")
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Scaglione dettaglio campagna promozionale"
    ''' <summary>
    ''' Adds one tier with its gadgets in a transaction of its own. Returns the new row key, or -1
    ''' when any step fails and everything is rolled back.
    ''' </summary>
    Public Function InserisciScaglioneDettaglioCampagna(ByVal ChiaveDettaglio As Integer, ByVal QuantitaScaglione As Decimal, _
                                                        ByVal AzionePrezzo As AzionePerPrezzoDettaglioCampagna, ByVal PrezzoUnitario As Decimal, _
                                                        ByVal AzioneSconti As AzionePerPrezzoDettaglioCampagna, _
                                                        ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, _
                                                        ByVal AzioneProAge As AzionePerPrezzoDettaglioCampagna, _
                                                        ByVal AzioneProCap As AzionePerPrezzoDettaglioCampagna, _
                                                        ByVal AzioneProNeg As AzionePerPrezzoDettaglioCampagna, _
                                                        ByVal ProvvigioneAgente As Decimal, ByVal ProvvigioneCapozona As Decimal, ByVal ProvvigioneNegozio As Decimal, _
                                                        ByVal HashGadget As Hashtable) As Integer

        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim ChiaveScaglione As Integer = InserisciScaglioneDettaglioCampagna(DBdata, DBdataTran, ChiaveDettaglio, QuantitaScaglione, AzionePrezzo, PrezzoUnitario, _
                                                                                AzioneSconti, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, _
                                                                               AzioneProAge, AzioneProCap, AzioneProNeg, ProvvigioneAgente, ProvvigioneCapozona, ProvvigioneNegozio, HashGadget)
            ' The inner overload signals failure with -1, so any key of zero or below is turned
            ' into an exception to force the rollback.
            If ChiaveScaglione <= 0 Then Throw New Exception("er_InserisciScalgioneDettaglioCampagna")

            DBdataTran.Commit()
            DBdata.Close()

            Return ChiaveScaglione
        Catch ex As Exception
            ' The rollback comes before logging here, while the other wrappers log first; the
            ' database outcome is the same.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new tier row under an existing detail and attaches its gadgets, inside the
    ''' caller's transaction. The new row copies the detail's identity fields, such as campaign,
    ''' entity, codes, categories, validity windows, packaging flag, country and associations. Its
    ''' pricing, discount and commission values come from the parameters. Returns the new key or -1.
    ''' </summary>
    Public Function InserisciScaglioneDettaglioCampagna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDettaglio As Integer, ByVal QuantitaScaglione As Decimal, _
                                                     ByVal AzionePrezzo As AzionePerPrezzoDettaglioCampagna, ByVal PrezzoUnitario As Decimal, _
                                                     ByVal azionesconti As AzionePerPrezzoDettaglioCampagna, _
                                                     ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, _
                                                     ByVal AzioneProAge As AzionePerPrezzoDettaglioCampagna, _
                                                     ByVal AzioneProCap As AzionePerPrezzoDettaglioCampagna, _
                                                     ByVal AzioneProNeg As AzionePerPrezzoDettaglioCampagna, _
                                                     ByVal ProvvigioneAgente As Decimal, ByVal ProvvigioneCapozona As Decimal, ByVal ProvvigioneNegozio As Decimal, _
                                                     ByVal HashGadget As Hashtable) As Integer
        Try
            'Recupera chiave campagna
            Dim Dettaglio As DettaglioCampagna = RecuperaDettaglioCampagna(DBdata, DBdataTran, ChiaveDettaglio)
            ' A detail with a key of zero or below is treated as not found, and the method stops
            ' before inserting anything.
            If Dettaglio.Chiave <= 0 Then Throw New Exception("er_RecuperaDettaglioCampagna")

            Dim ChiaveElemento As Integer

            ' InserisciDettaglioCampagna_Dati is fed with the stored detail, so a tier cannot
            ' disagree with its detail on campaign or validity dates. A zero or negative result is
            ' treated as a failed insert.
            ChiaveElemento = InserisciDettaglioCampagna_Dati(DBdata, DBdataTran, Dettaglio.ChiaveCampagna, ChiaveDettaglio, Dettaglio.TipoEntita, Dettaglio.StrCodiciEntita, Dettaglio.StrCategorieElemento, Dettaglio.ListaElementi, Dettaglio.CodiceProdotto, _
                                                             Dettaglio.ValiditaDa, Dettaglio.ValiditaA, Dettaglio.ValiditaWebDa, Dettaglio.ValiditaWebA, Dettaglio.Imballi, _
                                                             QuantitaScaglione, AzionePrezzo, PrezzoUnitario, azionesconti, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, _
                                                              AzioneProAge, AzioneProCap, AzioneProNeg, ProvvigioneAgente, ProvvigioneCapozona, ProvvigioneNegozio, Dettaglio.Nazione, Dettaglio.StrAssociazioni)
            If ChiaveElemento <= 0 Then Throw New Exception("er_InserisciDettaglioCampagna_Dati")

            'Gadget
            For Each GadgetScaglione As DictionaryEntry In HashGadget
                ' Each gadget is linked to the campaign and to the new tier key. The Hashtable key
                ' is converted with CStr and the value with CDec. A value that cannot be converted
                ' throws, which ends the insert with -1. If HashGadget is Nothing, the For Each
                ' throws; if it is empty, the tier is inserted with no gadgets.
                Dim GadgetInOmaggio As Integer = InserisciGadgetInOmaggioDettaglioCampagna(DBdata, DBdataTran, Dettaglio.ChiaveCampagna, ChiaveElemento, CStr(GadgetScaglione.Key), CDec(GadgetScaglione.Value))

                If GadgetInOmaggio <= 0 Then Throw New Exception("er_InserisciGadgetInOmaggioDettaglioCampagna")
            Next

            Return ChiaveElemento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Updates one tier's quantity, price, discount and commission values in its own transaction,
    ''' rolling back if the row is not updated exactly once.
    ''' </summary>
    Public Function ModificaScaglioneDettaglioCampagna(ByVal ChiaveScaglione As Integer, ByVal QuantitaScaglione As Decimal, _
                                                         ByVal AzionePrezzo As AzionePerPrezzoDettaglioCampagna, ByVal PrezzoUnitario As Decimal, _
                                                         ByVal AzioneSconti As AzionePerPrezzoDettaglioCampagna, _
                                                         ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, _
                                                         ByVal AzioneProAge As AzionePerPrezzoDettaglioCampagna, _
                                                         ByVal AzioneProCap As AzionePerPrezzoDettaglioCampagna, _
                                                         ByVal AzioneProNeg As AzionePerPrezzoDettaglioCampagna, _
                                                         ByVal ProvvigioneAgente As Decimal, ByVal ProvvigioneCapozona As Decimal, ByVal ProvvigioneNegozio As Decimal) As Boolean

        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not ModificaScaglioneDettaglioCampagna(DBdata, DBdataTran, ChiaveScaglione, QuantitaScaglione, AzionePrezzo, PrezzoUnitario, _
                                                      AzioneSconti, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, _
                                                      AzioneProAge, AzioneProCap, AzioneProNeg, ProvvigioneAgente, ProvvigioneCapozona, ProvvigioneNegozio) Then Throw New Exception("er_ModificaScalgioneDettaglioCampagna")

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes the pricing columns of the single dt_promo_dett row whose CHIAVE is the tier key,
    ''' plus the audit columns. The detail-level columns are left untouched, so changing the entity
    ''' or associations goes through ModificaDettaglioCampagna.
    ''' </summary>
    Public Function ModificaScaglioneDettaglioCampagna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveScaglione As Integer, ByVal QuantitaScaglione As Decimal, _
                                                   ByVal AzionePrezzo As AzionePerPrezzoDettaglioCampagna, ByVal PrezzoUnitario As Decimal, _
                                                   ByVal AzioneSconti As AzionePerPrezzoDettaglioCampagna, _
                                                   ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, _
                                                   ByVal AzioneProAge As AzionePerPrezzoDettaglioCampagna, _
                                                   ByVal AzioneProCap As AzionePerPrezzoDettaglioCampagna, _
                                                   ByVal AzioneProNeg As AzionePerPrezzoDettaglioCampagna, _
                                                   ByVal ProvvigioneAgente As Decimal, ByVal ProvvigioneCapozona As Decimal, ByVal ProvvigioneNegozio As Decimal) As Boolean
        Try
            Dim StrSQL As String

            StrSQL = "UPDATE dt_promo_dett"
            StrSQL += " SET PWDATA=CURRENT_TIMESTAMP,"
            StrSQL += " PWUTENTE='" & Replace(Login.Utente, "'", "''") & "',"
            StrSQL += " PWPROGRAMMA='" & Replace(Login.ApplicazioneDelTab, "'", "''") & "',"
            ' Decimal.ToString follows the current culture, so a comma decimal separator is
            ' swapped for the dot SQL expects. For example, 12.34567 is rounded to 12.3457,
            ' printed as 12,3457 under an Italian culture, and written as 12.3457. Math.Round on
            ' Decimal rounds midpoints to even, so 1.00005 becomes 1.0000.
            StrSQL += " QUANTITASCAGLIONE=" & Math.Round(QuantitaScaglione, 4).ToString.Replace(",", ".") & ","
            ' The enum is written as its underlying integer value.
            StrSQL += " AZIONEPREZZO=" & CInt(AzionePrezzo) & ","
            StrSQL += " PREZZOUNITARIO=" & Math.Round(PrezzoUnitario, 4).ToString.Replace(",", ".") & ","
            StrSQL += " AZIONESCONTI=" & CInt(AzioneSconti) & ","
            StrSQL += " SCONTO1=" & Math.Round(Sconto1, 4).ToString.Replace(",", ".") & ","
            StrSQL += " SCONTO2=" & Math.Round(Sconto2, 4).ToString.Replace(",", ".") & ","
            StrSQL += " SCONTO3=" & Math.Round(Sconto3, 4).ToString.Replace(",", ".") & ","
            StrSQL += " SCONTO4=" & Math.Round(Sconto4, 4).ToString.Replace(",", ".") & ","
            StrSQL += " SCONTO5=" & Math.Round(Sconto5, 4).ToString.Replace(",", ".") & ","
            StrSQL += " SCONTO6=" & Math.Round(Sconto6, 4).ToString.Replace(",", ".") & ","
            StrSQL += " SCONTO7=" & Math.Round(Sconto7, 4).ToString.Replace(",", ".") & ","
            StrSQL += " SCONTO8=" & Math.Round(Sconto8, 4).ToString.Replace(",", ".") & ","
            StrSQL += " SCONTO9=" & Math.Round(Sconto9, 4).ToString.Replace(",", ".") & ","
            StrSQL += " AZIONEPROAGE=" & CInt(AzioneProAge) & ","
            StrSQL += " AZIONEPROCAP=" & CInt(AzioneProCap) & ","
            StrSQL += " AZIONEPRONEG=" & CInt(AzioneProNeg) & ","
            StrSQL += " PROVVIGIONEAGENTE=" & Math.Round(ProvvigioneAgente, 4).ToString.Replace(",", ".") & ","
            StrSQL += " PROVVIGIONECAPOZONA=" & Math.Round(ProvvigioneCapozona, 4).ToString.Replace(",", ".") & ","
            StrSQL += " PROVVIGIONENEGOZIO=" & Math.Round(ProvvigioneNegozio, 4).ToString.Replace(",", ".")
            StrSQL += " WHERE CHIAVE=" & ChiaveScaglione

            ' Unlike the detail-level update, exactly one row must change. Zero or several rows
            ' are logged and returned as False.
            If Not (New OdbcCommand(StrSQL, DBdata, DBdataTran).ExecuteNonQuery() = 1) Then Throw New Exception("er_ModificaScalgioneDettaglioCampagna")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one tier and its gadgets in a transaction of its own.
    ''' </summary>
    Public Function EliminaScaglioneDettaglioCampagna(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not EliminaScaglioneDettaglioCampagna(DBdata, DBdataTran, Chiave) Then Throw New Exception("er_EliminaScaglioneDettaglioCampagna")

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the tier row first, then each gadget that RecuperaGadgetInOmaggioDettaglioCampagna
    ''' returns for the same key. A failure at either stage is logged and returned as False, leaving
    ''' the rollback to the caller.
    ''' </summary>
    Public Function EliminaScaglioneDettaglioCampagna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            ' The filter is passed as a StringCollection holding CHIAVE=n, and exactly one deleted
            ' row is required before the gadgets are touched.
            If Not (Utility.DeleteRecord(DBdata, DBdataTran, "dt_promo_dett", New Specialized.StringCollection() From {"CHIAVE=" & Chiave}, True) = 1) Then Throw New Exception("er_EliminaScaglioneDettaglioCampagna")

            Dim ListaGadget As ArrayList = RecuperaGadgetInOmaggioDettaglioCampagna(DBdata, DBdataTran, Chiave)

            For Each Gadget As GadgetInOmaggioDettaglioCampagna In ListaGadget
                If Not EliminaGadgetInOmaggioDettaglioCampagna(DBdata, DBdataTran, Gadget.Chiave) Then Throw New Exception("er_EliminaGadgetInOmaggioDettaglioCampagna")
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Cancels one tier and its gadgets in its own transaction.
    ''' </summary>
    Public Function AnnullaScaglioneDettaglioCampagna(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not AnnullaScaglioneDettaglioCampagna(DBdata, DBdataTran, Chiave) Then Throw New Exception("er_AnnullaScaglioneDettaglioCampagna")

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sets STATO to A on the tier row instead of deleting it, then cancels each of its gadgets the
    ''' same way. Exactly one row must be flagged; otherwise no gadget is touched and the method
    ''' returns False.
    ''' </summary>
    Public Function AnnullaScaglioneDettaglioCampagna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            If Not (Utility.SetFlag(DBdata, DBdataTran, "dt_promo_dett", "A", "STATO", New Specialized.StringCollection() From {"CHIAVE=" & Chiave}) = 1) Then Throw New Exception("er_AnnullaScaglioneDettaglioCampagna")

            Dim ListaGadget As ArrayList = RecuperaGadgetInOmaggioDettaglioCampagna(DBdata, DBdataTran, Chiave)

            For Each Gadget As GadgetInOmaggioDettaglioCampagna In ListaGadget
                If Not AnnullaGadgetInOmaggioDettaglioCampagna(DBdata, DBdataTran, Gadget.Chiave) Then Throw New Exception("er_AnnullaGadgetInOmaggioDettaglioCampagna")
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Restores one tier in a transaction of its own, committing only when the inner overload
    ''' reports success.
    ''' </summary>
    Public Function RipristinaScaglioneDettaglioCampagna(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not RipristinaScaglioneDettaglioCampagna(DBdata, DBdataTran, Chiave) Then Throw New Exception("er_RipristinaScaglioneDettaglioCampagna")

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

#End Region

End Class
