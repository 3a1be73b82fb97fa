' Edits and checks the header of a transport delivery note (table dt_ddttra_head) and keeps its
' rows and stock movements in step with it. ModificaTestataDDTTrasporto rewrites the header inside
' the caller's transaction. When the number, date or causal changed, it copies the new number and
' date to dt_ddttra_rows and dt_maga_mov and may append the causal's note; it can also move the
' sales delivery counter. Methods without a connection parameter open their own ODBC connection
' and transaction, call the overload that takes one, and commit or roll back. The
' ControllaNumeroDDTTrasporto overloads chain down to one version that reads the causal's
' numbering configuration and checks that the number is present and unique within its year.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniDDTTrasporto

#Region "Dichiarazioni variabili"
    'COMPATIBILITA' NET
#End Region

    ''' <summary>
    ''' Modificare la testata del DDT di Trasporto
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="ChiaveDDT"></param>
    ''' <param name="NumeroDDT"></param>
    ''' <param name="DataDDT"></param>
    ''' <param name="Causale"></param>
    ''' <param name="IndirizzoAlternativo"></param>
    ''' <param name="ModalitaConsegna"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModificaTestataDDTTrasporto(ByRef DBdata As System.Data.Odbc.OdbcConnection, _
                                                ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                                ByVal ChiaveDDT As Integer, _
                                                ByVal NumeroDDT As String, _
                                                ByVal DataDDT As Integer, _
                                                ByVal Causale As String, _
                                                ByVal IndirizzoAlternativo As String, _
                                                ByVal ModalitaConsegna As String, _
                                                ByVal ModalitaSpedizione As String, _
                                                ByVal Vettore As String, _
                                                ByVal Vettore2 As String, _
                                                ByVal PesoNetto As Double, _
                                                ByVal PesoLordo As Double, _
                                                ByVal NumeroColli As Integer, _
                                                ByVal AspettoEsterioreBeni As String, _
                                                ByVal AspettoEsterioreBeni2 As String, _
                                                ByVal DataOraSpedizione As DateTime, _
                                                ByVal UMPeso As String, _
                                                ByVal NumeroPallet As Integer, _
                                                ByVal PesoPallet As Decimal, _
                                                ByVal ContattoRifFatturazione As Integer, _
                                                ByVal ContattoRifSpedizione As Integer, _
                                                ByVal UtilizzoContatoreDDTVendita As Boolean, _
                                                ByVal TotaleVolume As Decimal) As Boolean

        ' The method never commits or rolls back: any failure is logged and returned as False. The
        ' caller that owns DBdataTran must then roll back, so that a partial header or row update
        ' is undone.
        Try
            ' The header as it was before the update. It is read first because the later steps
            ' compare its NumeroDDT, DataDDT and Causale with the new values to decide whether
            ' dependent rows, notes and counters need touching.
            Dim ObjTestata As TestataDDTTrasporto
            'Recupero testata
            ObjTestata = RecuperaTestataDDTTrasporto(DBdata, DBdataTran, ChiaveDDT)
            ' A key of zero or less means the header was not found, so nothing is updated.
            If ObjTestata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTTrasporto")

            'Update DDT Trasporto head
            Dim aSQLString As String
            ' The SQL is built as text. Only NUMERODDT, CAUSALE and UMPESO go through '?'
            ' placeholders; every other value is concatenated into the string.
            aSQLString = "UPDATE dt_ddttra_head"
            aSQLString = aSQLString & " SET PWDATA=CURRENT_TIMESTAMP,"
            aSQLString = aSQLString & " PWUTENTE='" & Login.Utente & "',"
            aSQLString = aSQLString & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' ODBC placeholders are positional, so the parameters added further down must follow
            ' the order of the '?' marks here: NUMERODDT, then CAUSALE, then UMPESO. Reordering
            ' either side silently swaps the values.
            aSQLString = aSQLString & " NUMERODDT=?,"
            aSQLString = aSQLString & " DATADDT=" & DataDDT & ","
            aSQLString = aSQLString & " CAUSALE=?,"
            ' Appending "" turns a Nothing argument into an empty string before
            ' Utility.ValidateString runs, so a missing text field is stored as '' rather than
            ' failing.
            aSQLString = aSQLString & " INDIRIZZOALTERNATIVO='" & Utility.ValidateString(IndirizzoAlternativo & "", TelnoVan.TelnoVan.MatchType.SimpleText) & "',"
            aSQLString = aSQLString & " MODALITACONSEGNA='" & Utility.ValidateString(ModalitaConsegna & "", TelnoVan.TelnoVan.MatchType.SimpleText) & "',"
            aSQLString = aSQLString & " MODALITASPEDIZIONE='" & Utility.ValidateString(ModalitaSpedizione & "", TelnoVan.TelnoVan.MatchType.SimpleText) & "',"
            aSQLString = aSQLString & " VETTORE='" & Utility.ValidateString(Vettore & "", TelnoVan.TelnoVan.MatchType.SimpleText) & "',"
            aSQLString = aSQLString & " VETTORE2='" & Utility.ValidateString(Vettore2 & "", TelnoVan.TelnoVan.MatchType.SimpleText) & "',"
            ' Rounds to six decimals, then swaps any comma for a dot so the SQL literal stays
            ' valid under a comma-decimal culture. For example, 12.3456789 rounds to 12.345679;
            ' ToString may yield "12,345679", which becomes 12.345679 in the statement.
            aSQLString = aSQLString & " PESONETTO=" & Math.Round(PesoNetto, 6).ToString.Replace(",", ".") & ","
            aSQLString = aSQLString & " PESOLORDO=" & Math.Round(PesoLordo, 6).ToString.Replace(",", ".") & ","
            aSQLString = aSQLString & " NUMEROCOLLI=" & NumeroColli & ","
            aSQLString = aSQLString & " ASPETTOESTERIOREBENI1='" & Utility.ValidateString(AspettoEsterioreBeni & "", TelnoVan.TelnoVan.MatchType.SimpleText) & "',"
            aSQLString = aSQLString & " ASPETTOESTERIOREBENI2='" & Utility.ValidateString(AspettoEsterioreBeni2 & "", TelnoVan.TelnoVan.MatchType.SimpleText) & "',"
            ' For a DateTime, Nothing is the default value DateTime.MinValue, so an unset shipping
            ' timestamp is written as SQL NULL instead of as that minimum date.
            If DataOraSpedizione = Nothing Then
                aSQLString = aSQLString & " DATAORASPEDIZIONE= NULL,"
            Else
                ' The invariant culture with an explicit pattern keeps the literal as yyyy-MM-dd
                ' HH:mm:ss whatever the server's regional settings are.
                aSQLString = aSQLString & " DATAORASPEDIZIONE='" & DataOraSpedizione.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            End If
            aSQLString = aSQLString & " NUMEROPALLET=" & NumeroPallet & ","
            aSQLString = aSQLString & " PESOPALLET=" & Math.Round(PesoPallet, 6).ToString.Replace(",", ".") & ","
            aSQLString = aSQLString & " UMPESO=?,"
            aSQLString = aSQLString & " CONTATTORIFFATTURAZIONE=" & ContattoRifFatturazione & ","
            aSQLString = aSQLString & " CONTATTORIFSPEDIZIONE=" & ContattoRifSpedizione & ","
            aSQLString = aSQLString & " TOTALEVOLUME=" & Math.Round(TotaleVolume, 6).ToString.Replace(",", ".") & ","
            ' Every header edit resets the printed flag to the text 'false'.
            ' SettaFlagStampatoTestataDDTTrasporto writes the same lowercase text form.
            aSQLString = aSQLString & " STAMPATO='false'"
            ' The WHERE clause uses only the key, with no company filter.
            aSQLString = aSQLString & " WHERE CHIAVE=" & ChiaveDDT
            Dim objCommand As New System.Data.Odbc.OdbcCommand(aSQLString, DBdata, DBdataTran)
            objCommand.Parameters.AddWithValue("NUMERODDT", NumeroDDT & "")
            objCommand.Parameters.AddWithValue("CAUSALE", Causale & "")
            objCommand.Parameters.AddWithValue("UMPESO", UMPeso & "")
            ' Exactly one header row must be updated; zero or more than one rows is treated as a
            ' failure.
            If objCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaTestataDDTTrasporto")

            'Dichiara Funzioni Anagrafiche
            Dim ObjFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            'Recupero e controllo causale
            Dim aCausaleVendita As FunzioniAnagrafiche.CausaleVendita = ObjFunzioniAnagrafiche.RecuperaCausaleVendita(DBdata, DBdataTran, Causale)
            ' The causal is looked up after the header update. An unknown causal therefore fails
            ' the whole method, and the caller's rollback undoes the update just made.
            If (aCausaleVendita.Codice & "").Trim = "" Then Throw New Exception("er_recuperacausalevendita_" & Causale)

            'Aggiornamento riferimenti su righe e movimenti di magazzino solo se variati il numero DDT, la data DDT o la causale
            If ObjTestata.NumeroDDT <> NumeroDDT OrElse ObjTestata.DataDDT <> DataDDT OrElse ObjTestata.Causale <> Causale Then
                ' Nothing is passed for the element code and type, so
                ' AggiornaRiferimentiTestataDDTTrasportoSuRigheDDTeMovimentiMagazzino sets only
                ' the number and date and leaves TIPOELEMENTO and CODICEELEMENTO as they are.
                If AggiornaRiferimentiTestataDDTTrasportoSuRigheDDTeMovimentiMagazzino(DBdata, DBdataTran, ChiaveDDT, NumeroDDT, DataDDT, Nothing, Nothing) = False Then Throw New Exception("er_AggiornaRiferimentiTestataDDTTrasportoSuRigheDDTeMovimentiMagazzino")
                'Inserimento della nota aziendale drp
                Dim aTipodocCausale As String = "DDTTRASPORTO"
                ' The causal's note is copied only if it is non-blank.
                If (aCausaleVendita.Codice & "").Trim <> "" AndAlso (aCausaleVendita.Nota & "").Trim <> "" Then
                    ' The note is copied only if RiportaNotaSuTipiDoc contains "DDTTRASPORTO"
                    ' anywhere in its text. The test is a substring search, not a match on a whole
                    ' list item.
                    If (aCausaleVendita.RiportaNotaSuTipiDoc & "").Trim <> "" AndAlso aCausaleVendita.RiportaNotaSuTipiDoc.IndexOf(aTipodocCausale) <> -1 Then
                        ' The note is added at the foot of the document ("FONDO") and tagged as
                        ' carried over from the causal.
                        If InserisciNotaTestataDDTTrasporto(DBdata, DBdataTran, ChiaveDDT, aCausaleVendita.Nota, "FONDO", True, "", 0, FunzioniCommenti.TipoNota.RiportataDaCausale, False) = False Then
                            Throw New Exception("er_InserisciNotaTestataDDTTrasporto")
                        End If
                    End If
                End If
            End If

            ' When the sales delivery counter is in use, a changed number is written into that
            ' counter. If the number did not change, the counter is released instead.
            If UtilizzoContatoreDDTVendita = True Then
                Dim ObjFunzioniDDTVendita As New FunzioniDDTVendita(Login)
                ' Both counter paths run after the header and rows are already updated in the same
                ' transaction, so a counter failure also fails the whole edit.
                If ObjTestata.NumeroDDT <> NumeroDDT Then
                    If (Causale & "").Trim <> "" Then
                        Dim objFunzPegasoWeb As New FunzioniPegasoWeb(Login)
                        ' The numbering configuration is read under "DDTVEN" here, whereas the
                        ' number check further down reads it under "DDTTRA".
                        Dim aHashConfNumDoc As Hashtable = objFunzPegasoWeb.recuperaConfNumDocDaCausale(DBdata, DBdataTran, "DDTVEN", FunzioniAnagrafiche.TipoCausale.Vendita, CStr(aCausaleVendita.TipoCausale), aCausaleVendita.Codice)
                        ' The first value of the returned Hashtable is taken as the list of
                        ' counter configurations for the causal.
                        Dim aListConfNumDoc As ArrayList = aHashConfNumDoc.Values(0)
                        If aListConfNumDoc.Count <= 0 Then Throw New Exception("er_recuperaConfNumDocDaCausale_DDTVEN")
                        ' The first four characters of DataDDT are taken as the year and
                        ' implicitly converted to Integer to select the counter. DataDDT must
                        ' therefore have the year as its leading four digits; a shorter value
                        ' makes Substring throw, and the method returns False.
                        Dim aID As Integer = DataDDT.ToString.Substring(0, 4)
                        If ObjFunzioniDDTVendita.SettaContatoreNumeroDDTVendita(DBdata, DBdataTran, NumeroDDT, aID, aListConfNumDoc) = False Then Throw New Exception("er_SettaContatoreNumeroDDTVendita")
                    End If
                Else
                    ' The literal "SessionID" and False are passed to SbloccaContatore exactly as
                    ' written.
                    If ObjFunzioniDDTVendita.SbloccaContatore(DBdata, DBdataTran, False, "SessionID") = False Then Throw New Exception("er_SbloccaContatore")
                End If
            End If
            Return True

        Catch ex As Exception
            ' Errors are logged with the current user's name. Only the Boolean result tells the
            ' caller that something failed.
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Standalone variant: it opens its own connection on the company database, runs the
    ''' transactional overload in a new transaction, and commits only if that overload returns True.
    ''' </summary>
    Public Function SettaFlagInviatoDocFlusso(ByVal KDDT As Integer, ByVal NewStato As Boolean) As Boolean

        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            ' The four-argument call resolves to the overload that takes a connection and a
            ' transaction, which does the actual flag update.
            If SettaFlagInviatoDocFlusso(DBData, DBDataTran, KDDT, NewStato) = False Then Throw New Exception("er_SettaFlagInviatoDocFlusso")
            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            ' Rolls back only if BeginTransaction was reached, so a failure while opening the
            ' connection does not dereference Nothing.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            ' Closes the connection on every path, including after an exception thrown before the
            ' explicit Close.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function


    ''' <summary>
    ''' Setta il flag inviato flusso
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="KDDT"></param>
    ''' <param name="NewStato"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SettaFlagInviatoDocFlusso(ByRef DBdata As System.Data.Odbc.OdbcConnection, _
                                              ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                              ByVal KDDT As Integer, ByVal NewStato As Boolean) As Boolean

        ' Sets INVIATOFLUSSO on one header through Utility.SetFlag, selecting the row by key
        ' alone. The Boolean NewStato is passed as it is.
        Try
            Dim ColWhere As New System.Collections.Specialized.StringCollection
            ColWhere.Add("CHIAVE=" & KDDT)
            ' SetFlag must report exactly one affected row; a missing or duplicated key counts as
            ' failure.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_ddttra_head", NewStato, "INVIATOFLUSSO", ColWhere) <> 1 Then Throw New Exception("er_SetFlag")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Aggiorna riferimenti su riga DDT e movimenti di magazzino a seguito di modifica testata
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ChiaveDDT"></param>
    ''' <param name="NumeroDDT"></param>
    ''' <param name="DataDDT"></param>
    ''' <param name="CodiceElemento"></param>
    ''' <param name="TipoElemento"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function AggiornaRiferimentiTestataDDTTrasportoSuRigheDDTeMovimentiMagazzino(ByRef DBdata As System.Data.Odbc.OdbcConnection, _
                                                                                         ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                                                                         ByVal ChiaveDDT As Integer, _
                                                                                         ByVal NumeroDDT As String, _
                                                                                         ByVal DataDDT As Integer, _
                                                                                         ByVal CodiceElemento As String, _
                                                                                         ByVal TipoElemento As String) As Boolean

        ' Copies the header's number and date, and optionally the element type and code, onto the
        ' note's rows and its stock movements. Each argument left as Nothing (or 0 for the date)
        ' leaves its column untouched.
        Try
            Dim aSQLString As String
            Dim objCommand As System.Data.Odbc.OdbcCommand
            Dim aRowsAffected As Integer
            aSQLString = "UPDATE dt_ddttra_rows"
            aSQLString = aSQLString & " SET PWDATA=CURRENT_TIMESTAMP,"
            aSQLString = aSQLString & " PWUTENTE='" & Login.Utente & "',"
            aSQLString = aSQLString & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' NumeroDDT being Nothing skips the column. An empty string is still written.
            If NumeroDDT IsNot Nothing Then
                aSQLString = aSQLString & " NUMERODDT=?,"
            End If
            ' For an Integer, Nothing equals 0, so a DataDDT of 0 leaves the date columns as they
            ' are.
            If DataDDT <> Nothing Then
                aSQLString = aSQLString & " DATADDT=" & DataDDT & ","
            End If
            ' The element fields are written only when both type and code are supplied, so the two
            ' are never set separately.
            If TipoElemento IsNot Nothing AndAlso CodiceElemento IsNot Nothing Then
                aSQLString = aSQLString & " TIPOELEMENTO='" & Utility.ValidateString(TipoElemento & "", TelnoVan.TelnoVan.MatchType.SimpleText) & "',"
                aSQLString = aSQLString & " CODICEELEMENTO='" & Utility.ValidateString(CodiceElemento & "", TelnoVan.TelnoVan.MatchType.SimpleText) & "',"
            End If
            ' Every SET fragment ends with a comma, including the PWPROGRAMMA one that is always
            ' present. The trailing comma is therefore always trimmed here before WHERE is
            ' appended.
            If aSQLString.EndsWith(",") Then aSQLString = aSQLString.Remove(aSQLString.Length - 1, 1)
            aSQLString = aSQLString & " WHERE CHIAVEDDT=" & ChiaveDDT
            objCommand = New System.Data.Odbc.OdbcCommand(aSQLString, DBdata, DBdataTran)
            If NumeroDDT IsNot Nothing Then objCommand.Parameters.AddWithValue("NUMERODDT", NumeroDDT)
            ' The number of rows changed is not checked: a note with no rows is accepted and the
            ' method goes on to the movements.
            aRowsAffected = objCommand.ExecuteNonQuery()

            aSQLString = "UPDATE dt_maga_mov"
            aSQLString = aSQLString & " SET PWDATA=CURRENT_TIMESTAMP,"
            aSQLString = aSQLString & " PWUTENTE='" & Login.Utente & "',"
            aSQLString = aSQLString & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            If NumeroDDT IsNot Nothing Then
                aSQLString = aSQLString & " NUMERODDT=?,"
            End If
            If DataDDT <> Nothing Then
                aSQLString = aSQLString & " DATADDT=" & DataDDT & ","
                ' On stock movements, both DATADDT and the movement's own DATA are set to the
                ' document date, so changing the note's date also moves its movements to that
                ' date.
                aSQLString = aSQLString & " DATA=" & DataDDT & ","
            End If
            If TipoElemento IsNot Nothing AndAlso CodiceElemento IsNot Nothing Then
                aSQLString = aSQLString & " TIPOELEMENTO='" & Utility.ValidateString(TipoElemento & "", TelnoVan.TelnoVan.MatchType.SimpleText) & "',"
                aSQLString = aSQLString & " CODICEELEMENTO='" & Utility.ValidateString(CodiceElemento & "", TelnoVan.TelnoVan.MatchType.SimpleText) & "',"
            End If
            If aSQLString.EndsWith(",") Then aSQLString = aSQLString.Remove(aSQLString.Length - 1, 1)
            ' Only movements tied to this note are changed: those with this company or no company,
            ' the same CHIAVEDDT, and TIPODDT='T'.
            aSQLString = aSQLString & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CHIAVEDDT=" & ChiaveDDT & " AND TIPODDT='T'"
            objCommand = New System.Data.Odbc.OdbcCommand(aSQLString, DBdata, DBdataTran)
            If NumeroDDT IsNot Nothing Then objCommand.Parameters.AddWithValue("NUMERODDT", NumeroDDT)
            ' As with the rows, zero matched movements is not an error; the method returns True.
            aRowsAffected = objCommand.ExecuteNonQuery()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Setta il flag stampato
    ''' </summary>
    ''' <param name="ChiaveDDT"></param>
    ''' <param name="NewStato"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SettaFlagStampatoTestataDDTTrasporto(ByVal ChiaveDDT As Integer, _
                                                         ByVal NewStato As Boolean) As Boolean

        ' Standalone wrapper with the same pattern as SettaFlagInviatoDocFlusso: it opens a
        ' connection, starts a transaction, delegates, then commits, or rolls back and returns
        ' False.
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If SettaFlagStampatoTestataDDTTrasporto(DBData, DBDataTran, ChiaveDDT, NewStato) = False Then Throw New Exception("er_SettaFlagStampatoTestataDDTTrasporto")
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
    ''' Setta il flag stampato
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ChiaveDDT"></param>
    ''' <param name="NewStato"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SettaFlagStampatoTestataDDTTrasporto(ByRef DBdata As System.Data.Odbc.OdbcConnection, _
                                                         ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                                         ByVal ChiaveDDT As Integer, ByVal NewStato As Boolean) As Boolean

        Try
            Dim ColWhere As New System.Collections.Specialized.StringCollection
            ColWhere.Add("CHIAVE=" & ChiaveDDT)
            ' NewStato is passed as the lowercase text "true" or "false". This matches the 'false'
            ' literal that ModificaTestataDDTTrasporto writes into STAMPATO. Exactly one row must
            ' change.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_ddttra_head", NewStato.ToString.ToLower, "STAMPATO", ColWhere) <> 1 Then Throw New Exception("er_SetFlag")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Opens a connection without a transaction and returns the check's result code: an empty
    ''' string when the number is accepted, an "at_" warning, or "er_ControllaNumeroDDTTrasporto" on
    ''' any error.
    ''' </summary>
    Public Function ControllaNumeroDDTTrasporto(ByVal NumeroDDT As String, _
                                      ByVal DataDDT As Integer, _
                                      ByVal CodiceCausale As String, _
                                      ByVal ChiaveDDT As Integer, _
                                      ByVal ControllaDDTVen As Boolean) As String

        Dim DBData As New Odbc.OdbcConnection
        Dim aRitorno As String
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' CodiceCausale is a String, so this call binds to the overload that looks up the
            ' causal by code.
            aRitorno = ControllaNumeroDDTTrasporto(DBData, NumeroDDT, DataDDT, CodiceCausale, ChiaveDDT, ControllaDDTVen)
            DBData.Close()

            Return aRitorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaNumeroDDTTrasporto"


        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Controlla il numero di DDT di Trasporto, a seconda del formato può esser reso obbligatorio
    ''' e in base al contatore interno può esser controllato l'univocità nel tempo
    ''' (stessa logica dei DDT di Vendita)
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="NumeroDDT"></param>
    ''' <param name="DataDDT"></param>
    ''' <param name="CodiceCausale"></param>
    ''' <param name="ChiaveDDT">se non=0 esclude il DDT dalla ricerca di altri con lo stesso numero</param>
    ''' <returns>
    ''' er_ControllaNumeroDDTTrasporto
    ''' at_numeroddt -> Attenzione numero DDT obbligatorio
    ''' at_numeroddtnonunivoco -> Numero DDT non valido: non è un numero univoco</returns>
    ''' <remarks></remarks>
    '''
    Public Function ControllaNumeroDDTTrasporto(ByRef DBdata As Odbc.OdbcConnection, _
                                            ByVal NumeroDDT As String, _
                                            ByVal DataDDT As Integer, _
                                            ByVal CodiceCausale As String, _
                                            ByVal ChiaveDDT As Integer, _
                                            ByVal ControllaDDTVen As Boolean) As String
        'Controlla il numero del documento
        Try
            ' Passes Nothing as the transaction, so the commands further down are created on the
            ' connection alone.
            Return ControllaNumeroDDTTrasporto(DBdata, Nothing, NumeroDDT, DataDDT, CodiceCausale, ChiaveDDT, ControllaDDTVen)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaNumeroDDTTrasporto"

        End Try
    End Function

    ''' <summary>
    ''' Same as the overload above, but for a caller that already holds the causal object, which
    ''' saves a lookup. The result is returned by assigning to the function name.
    ''' </summary>
    Public Function ControllaNumeroDDTTrasporto(ByRef DBdata As Odbc.OdbcConnection, _
                                            ByVal NumeroDDT As String, _
                                            ByVal DataDDT As Integer, _
                                            ByVal ObjCausale As FunzioniAnagrafiche.CausaleVendita, _
                                            ByVal ChiaveDDT As Integer, _
                                            ByVal ControllaDDTVen As Boolean) As String
        'Controlla il numero del documento
        Try
            ' Passes Nothing as the transaction, which binds to the overload that takes a
            ' CausaleVendita.
            ControllaNumeroDDTTrasporto = ControllaNumeroDDTTrasporto(DBdata, Nothing, NumeroDDT, DataDDT, ObjCausale, ChiaveDDT, ControllaDDTVen)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ControllaNumeroDDTTrasporto = "er_ControllaNumeroDDTTrasporto"

        End Try
    End Function


    ''' <summary>
    ''' Controlla il numero di DDT di Trasporto, a seconda del formato può esser reso obbligatorio
    ''' e in base al contatore interno può esser controllato l'univocità nel tempo
    ''' (stessa logica dei DDT di Vendita)
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBDataTran">può essere nothing</param>
    ''' <param name="NumeroDDT">può essere nothing (in tal caso controlla solo l'obbligatorietà del formato)</param>
    ''' <param name="DataDDT"></param>
    ''' <param name="CodiceCausale"></param>
    ''' <param name="ChiaveDDT">se non=0 esclude il DDT dalla ricerca di altri con lo stesso numero</param>
    ''' <returns>
    ''' er_ControllaNumeroDDTTrasporto
    ''' at_numeroddt -> Attenzione numero DDT obbligatorio
    ''' at_numeroddtnonunivoco -> Numero DDT non valido: non è un numero univoco
    ''' </returns>
    ''' <remarks></remarks>
    Public Function ControllaNumeroDDTTrasporto(ByRef DBdata As Odbc.OdbcConnection, _
                                                ByRef DBDataTran As Odbc.OdbcTransaction, _
                                                ByVal NumeroDDT As String, _
                                                ByVal DataDDT As Integer, _
                                                ByVal CodiceCausale As String, _
                                                ByVal ChiaveDDT As Integer, _
                                                ByVal ControllaDDTVen As Boolean) As String
        ' Resolves the causal code to its full record and forwards it to the overload that does
        ' the checks. An empty Codice after the lookup means the causal was not found.
        Try
            Dim objFunzAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim aCausalivendita As FunzioniAnagrafiche.CausaleVendita = objFunzAnagrafiche.RecuperaCausaleVendita(DBdata, DBDataTran, CodiceCausale)
            If aCausalivendita.Codice = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & CodiceCausale)
            Return ControllaNumeroDDTTrasporto(DBdata, DBDataTran, NumeroDDT, DataDDT, aCausalivendita, ChiaveDDT, ControllaDDTVen)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaNumeroDDTTrasporto"

        End Try
    End Function

    ''' <summary>
    ''' Core check. The number is rejected as missing when it is empty and the uniqueness check is
    ''' on; it is rejected as not unique when an active header of the same company and year already
    ''' uses it. Optionally the check can be repeated with the sales delivery rules.
    ''' </summary>
    Public Function ControllaNumeroDDTTrasporto(ByRef DBdata As Odbc.OdbcConnection, _
                                                    ByRef DBDataTran As Odbc.OdbcTransaction, _
                                                    ByVal NumeroDDT As String, _
                                                    ByVal DataDDT As Integer, _
                                                    ByVal ObjCausale As FunzioniAnagrafiche.CausaleVendita, _
                                                    ByVal ChiaveDDT As Integer, _
                                                    ByVal ControllaDDTVen As Boolean) As String
        Try
            ' An empty string is the "number accepted" result, and it is returned when no check
            ' fails.
            Dim aRetStr As String = ""

            'Utilizzo la classe gestione configurazione file pegaso web per recuperare
            'i dati confNumDoc della causale in questione
            Dim objFunzPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim aHashConfNumDoc As Hashtable = objFunzPegasoWeb.recuperaConfNumDocDaCausale(DBdata, DBDataTran, "DDTTRA", FunzioniAnagrafiche.TipoCausale.Vendita, CStr(ObjCausale.TipoCausale), ObjCausale.Codice)
            ' Both an empty Hashtable and an empty first list are errors, because the counter type
            ' decides which checks apply.
            If aHashConfNumDoc.Count <= 0 Then Throw New Exception("er_hashConfNumDoc_DDTTRA")
            Dim aListConfNumDoc As ArrayList = aHashConfNumDoc.Values(0)
            If aListConfNumDoc.Count <= 0 Then Throw New Exception("er_listConfNumDoc_DDTTRA")

            'Prepara azioni
            ''In base alla tipologia di numerazione definita nella causale contabile va a
            'controllare il numero del documento in questione
            Dim aControllaUnivocitaNumDocAttivato As Boolean = True
            Dim aCodiceCausaleDDTVEN As String = ""
            ' If any configuration entry has a hidden automatic counter, the uniqueness check is
            ' switched off. After the loop, aCodiceCausaleDDTVEN holds that entry's code, or the
            ' last entry's code when none is hidden.
            For Each aConfCod As FunzioniPegasoWeb.confCodici In aListConfNumDoc
                aCodiceCausaleDDTVEN = aConfCod.codice
                If aConfCod.tipoContatore = FunzioniPegasoWeb.tipoContatoreConfCod.autoNascosto Then
                    aControllaUnivocitaNumDocAttivato = False
                    Exit For
                End If
            Next

            ' In VB a Nothing string equals "". The block is skipped only when the number is empty
            ' and a hidden automatic counter exists. An empty number with the check on returns
            ' "at_numeroddt", and any non-empty number is always checked for duplicates.
            If NumeroDDT <> "" OrElse aControllaUnivocitaNumDocAttivato = True Then
                'verifica che il documento non sia già presente con lo stesso numero tranne nella causale tra ed alias
                'inoltre il doc non va controllato se eliminabile
                'l'utente forza un numero diverso
                If NumeroDDT = "" Then
                    Return "at_numeroddt"
                End If

                Dim aSQLString As String
                aSQLString = "SELECT NUMERODDT FROM dt_ddttra_head"
                ' Only headers of this company (or with no company) whose STATO is null or empty
                ' are compared, so headers with any STATO value cannot cause a clash.
                aSQLString = aSQLString & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') AND NUMERODDT=?"
                ' The year is compared as text built from the first four digits of DataDDT against
                ' the database YEAR of DATADDT converted to a date, so the same number may be
                ' reused in a different year.
                aSQLString = aSQLString & " AND YEAR(" & Utility.SQL_IntToDate("DATADDT") & ")=" & DataDDT.ToString.Substring(0, 4)
                ' A non-zero ChiaveDDT excludes the note being edited, so saving a note with its
                ' own unchanged number does not count as a duplicate.
                If ChiaveDDT <> Nothing Then
                    aSQLString = aSQLString & " AND CHIAVE<>" & ChiaveDDT
                End If
                Dim aCommand As Odbc.OdbcCommand = Nothing
                ' A command on a connection that has an open transaction must be enrolled in it. A
                ' null DBDataTran means the connection is used without one.
                If DBDataTran IsNot Nothing Then
                    aCommand = New OdbcCommand(aSQLString, DBdata, DBDataTran)
                Else
                    aCommand = New OdbcCommand(aSQLString, DBdata)
                End If
                aCommand.Parameters.AddWithValue("NUMERODDT", NumeroDDT)
                'Se trova documenti, è segnalato "at_numeroddtnonunivoco"
                If (aCommand.ExecuteScalar & "").Trim <> "" Then
                    Return "at_numeroddtnonunivoco"
                End If

                ' The extended check runs only when the code taken from the loop above is
                ' referenced as DDTVEN by at least one active accounting causal of this company.
                If ControllaDDTVen = True Then
                    'Controllo avanzato se la causale DDT vendita è usata da una causale contabile
                    aSQLString = "SELECT count(*) FROM pw_causcont WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
                    aSQLString = aSQLString & " AND DDTVEN=?"
                    If DBDataTran IsNot Nothing Then
                        aCommand = New OdbcCommand(aSQLString, DBdata, DBDataTran)
                    Else
                        aCommand = New OdbcCommand(aSQLString, DBdata)
                    End If
                    aCommand.Parameters.AddWithValue("DDTVEN", aCodiceCausaleDDTVEN & "")

                    Dim aCount As Object = aCommand.ExecuteScalar
                    ' COUNT(*) comes back as an Object. It is checked against DBNull and Nothing
                    ' before being parsed, and only a positive count triggers the sales delivery
                    ' check.
                    If aCount IsNot DBNull.Value AndAlso aCount IsNot Nothing AndAlso Integer.Parse(aCount) > 0 Then
                        'AGGIUNTA 20/02/2014 METODO PER LA CONFIGURAZIONE DEL CONTATORE NUMERI DDT VENDITA
                        Dim objDDTVen As New FunzioniDDTVendita(Login)
                        ' The result of the sales delivery number check is returned unchanged, so
                        ' its own codes reach the caller. False is passed as its last argument.
                        aRetStr = objDDTVen.ControllaNumeroDDTVendita(DBdata, DBDataTran, NumeroDDT, DataDDT, ObjCausale, ChiaveDDT, False)
                        Return aRetStr
                    End If
                End If

            End If

            ' Reached when every applicable check passed, or none applied; aRetStr is still the
            ' empty string here.
            Return aRetStr
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaNumeroDDTTrasporto"

        End Try
    End Function

    ''' <summary>
    ''' Elimina DDT di trasporto
    ''' </summary>
    ''' <param name="ChiaveDDT"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaDDTTrasporto(ByVal ChiaveDDT As Integer) As Boolean

        ' Uses three connections: the company database in a transaction, the archive database in a
        ' second transaction, and another company connection with no transaction.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Dim DBArchivio As New System.Data.Odbc.OdbcConnection
        Dim DBArchivioTran As System.Data.Odbc.OdbcTransaction = Nothing
        Dim DBCommon As New System.Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction
            ' DBCommon uses the same company connection string as DBData but begins no
            ' transaction, so work done through it is not covered by DBDataTran.
            DBCommon.ConnectionString = Login.DBAziendaString
            DBCommon.Open()

            If EliminaDDTTrasporto(DBCommon, DBData, DBDataTran, DBArchivio, DBArchivioTran, ChiaveDDT) = False Then Throw New Exception("er_EliminaDDTTrasporto")

            ' The company transaction is committed before the archive one. The two commits are
            ' independent.
            DBDataTran.Commit()
            ' Clearing the reference after the commit keeps the Catch from calling Rollback on an
            ' already committed transaction if the archive commit fails. In that case only the
            ' archive transaction is rolled back.
            DBDataTran = Nothing
            DBData.Close()
            DBArchivioTran.Commit()
            DBArchivio.Close()
            DBCommon.Close()

            Return True

        Catch ex As Exception
            ' Each transaction is rolled back only if it was started and not already committed
            ' (the company one is cleared after its commit).
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' All three connections are closed on every path, whichever of them was opened before
            ' a failure.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
            If DBCommon.State <> ConnectionState.Closed Then DBCommon.Close()
        End Try

    End Function
End Class
