Imports TelnoVan.TelnoVan

Partial Public Class FunzioniListini

#Region "Sezione scaglioni"
    ''' <summary>
    ''' Opens its own connection for a check outside any transaction. It returns "" when the
    ''' quantity is free, "at_quantitascaglionenonvalida" on a duplicate, and
    ''' "er_controlloquantitascaglione" when an exception is caught.
    ''' </summary>
    Public Function ControllaQuantitaScaglione(ByVal ChiaveRiga As Integer, ByVal QuantitaScaglione As Decimal, Optional ByVal ChiaveScaglione As Integer = 0) As String
        Dim DBData As New Odbc.OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Res As String = ControllaQuantitaScaglione(DBData, ChiaveRiga, QuantitaScaglione, ChiaveScaglione)

            ' The connection is closed before returning, and the Finally closes it again only if
            ' an exception left it open.
            DBData.Close()

            Return Res

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Errors reach the caller as a code string, not as an exception, so callers must test
            ' the returned text.
            Return "er_controlloquantitascaglione"
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Controlla che non esista già uno scaglione con la stessa quantità
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="ChiaveRiga">Chiave della riga. Oppure della riga di cui <paramref name="ChiaveScaglione"/> fa parte qualora <paramref name="ChiaveScaglione"/> sia diverso da 0</param>
    ''' <param name="QuantitaScaglione"></param>
    ''' <param name="ChiaveScaglione">Se diverso da 0 identifica che si vuole modificare lo scaglione e quindi non è un controllo su un nuovo scaglione</param>
    ''' <returns>
    ''' ""                                          ok
    ''' at_quantitascaglionenonvalida               Quantità scaglione non valida
    ''' </returns>
    ''' <remarks></remarks>
    Public Function ControllaQuantitaScaglione(ByRef DBData As Odbc.OdbcConnection, ByVal ChiaveRiga As Integer, ByVal QuantitaScaglione As Decimal, Optional ByVal ChiaveScaglione As Integer = 0) As String
        Try
            Return ControllaQuantitaScaglione(DBData, Nothing, ChiaveRiga, QuantitaScaglione, ChiaveScaglione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controlloquantitascaglione"
        End Try
    End Function

    ''' <summary>
    ''' Controlla che non esista già uno scaglione con la stessa quantità
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="ChiaveRiga">Chiave della riga. Oppure della riga di cui <paramref name="ChiaveScaglione"/> fa parte qualora <paramref name="ChiaveScaglione"/> sia diverso da 0</param>
    ''' <param name="QuantitaScaglione"></param>
    ''' <param name="ChiaveScaglione">Se diverso da 0 identifica che si vuole modificare lo scaglione e quindi non è un controllo su un nuovo scaglione</param>
    ''' <returns>
    ''' ""                                          ok
    ''' at_quantitascaglionenonvalida               Quantità scaglione non valida
    ''' </returns>
    ''' <remarks></remarks>
    Public Function ControllaQuantitaScaglione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal QuantitaScaglione As Decimal, Optional ByVal ChiaveScaglione As Integer = 0) As String
        Try
            ' For a new tier the lookup uses the row key, and when a tier is being edited it uses
            ' the tier's own key. Either way aScaglione supplies the list, product, validity and
            ' unit that the duplicate search filters on.
            Dim ChiaveDiLookup As Integer = If(ChiaveScaglione = 0, ChiaveRiga, ChiaveScaglione) 'Se ho modificato lo scaglione lavoro con la chiave dello scaglione

            Dim aScaglione As Scaglione = RecuperaScaglione(DBdata, DBDataTran, ChiaveDiLookup, False)

            Dim ControlloDaEseguire As Boolean = True 'Non voglio fare il controllo in caso della modifica di uno scaglione e la quantità non sia variata

            ' An edit that keeps the same quantity skips the search. Otherwise the edited tier
            ' could be reported as clashing with its own current quantity.
            If ChiaveScaglione <> 0 AndAlso aScaglione.QuantitaScaglione = QuantitaScaglione Then
                ControlloDaEseguire = False
            End If

            If ControlloDaEseguire Then
                Dim Query As String = "SELECT QUANTITASCAGLIONE FROM dt_listin_rows WHERE CHIAVELISTINO=" & aScaglione.ChiaveListino
                Query = Query & " AND PRODOTTO=?"
                Query = Query & " AND VALIDITADA=" & aScaglione.ValiditaDa
                Query = Query & " AND VALIDITAA=" & aScaglione.ValiditaA
                ' The query needs a dot as the decimal separator whatever the current culture, so
                ' with an Italian culture 12,5 becomes "12.5".
                Query = Query & " AND QUANTITASCAGLIONE=" & Decimal.Parse(QuantitaScaglione).ToString.Replace(",", ".")
                If ChiaveScaglione <> 0 Then
                    ' Editing leaves the tier itself out of the search, so only other tiers with
                    ' the same quantity count as duplicates.
                    Query = Query & " AND CHIAVE<>" & ChiaveScaglione
                End If
                Query = Query & " AND UNITAMISURA = ?"
                Query += " ORDER BY QUANTITASCAGLIONE DESC"

                Dim DBCmd As Odbc.OdbcCommand = Nothing

                ' The check works both inside a running transaction and on a plain connection. In
                ' a transaction it also sees tiers not yet committed.
                If DBDataTran Is Nothing Then
                    DBCmd = New Odbc.OdbcCommand(Query, DBdata)
                Else
                    DBCmd = New Odbc.OdbcCommand(Query, DBdata, DBDataTran)
                End If

                ' ODBC binds "?" placeholders by position, not by name, so PRODOTTO must be added
                ' before UNITAMISURA to match the order of the placeholders in the query.
                DBCmd.Parameters.AddWithValue("PRODOTTO", aScaglione.Prodotto & "")
                DBCmd.Parameters.AddWithValue("UNITAMISURA", aScaglione.UnitaMisura & "")

                ' ExecuteScalar reads only the first column of the first row. Every matching row
                ' carries the same quantity because of the WHERE filter. When no row matches, the
                ' result is Nothing, which CDec turns into 0.
                Dim retval As Decimal = CDec(DBCmd.ExecuteScalar)

                If retval = QuantitaScaglione Then
                    Return "at_quantitascaglionenonvalida"
                End If

                Return ""
            End If

            Return ""

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controlloquantitascaglione"
        End Try
    End Function

    ''' <summary>
    ''' Verifica la presenza di uno scaglione sul listino
    ''' </summary>
    ''' <param name="ChiaveListino"></param>
    ''' <param name="Prodotto"></param>
    ''' <param name="ValiditaDa"></param>
    ''' <param name="ValiditaA"></param>
    ''' <param name="UnitaMisura"></param>
    ''' <param name="QuantitaScaglione"></param>
    ''' <returns>"" Ok!; at_scaglionegiapresente lo scaglione è già presente nel sistema, er_ControllaPresenzaScaglione errore generico</returns>
    ''' <remarks></remarks>
    Public Function ControllaPresenzaScaglione(ByVal ChiaveListino As Integer, ByVal Prodotto As String, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, ByVal UnitaMisura As String, ByVal QuantitaScaglione As Decimal) As String
        ' Same result codes as the transactional overload: "" when no tier matches,
        ' "at_scaglionegiapresente" when one does, and "er_ControllaPresenzaScaglione" on error.
        Dim DBData As New Odbc.OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Res As String = ControllaPresenzaScaglione(DBData, Nothing, ChiaveListino, Prodotto, ValiditaDa, ValiditaA, UnitaMisura, QuantitaScaglione)

            DBData.Close()

            Return Res

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaPresenzaScaglione"
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Verifica la presenza di uno scaglione sul listino
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="ChiaveListino"></param>
    ''' <param name="Prodotto"></param>
    ''' <param name="ValiditaDa"></param>
    ''' <param name="ValiditaA"></param>
    ''' <param name="UnitaMisura"></param>
    ''' <param name="QuantitaScaglione"></param>
    ''' <returns>"" Ok!; at_scaglionegiapresente lo scaglione è già presente nel sistema, er_ControllaPresenzaScaglione errore generico</returns>
    ''' <remarks></remarks>
    Public Function ControllaPresenzaScaglione(ByRef DBData As Odbc.OdbcConnection, ByVal ChiaveListino As Integer, ByVal Prodotto As String, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, ByVal UnitaMisura As String, ByVal QuantitaScaglione As Decimal) As String
        Try

            ' Passing Nothing as the transaction makes the inner overload build its command
            ' without a transaction.
            Return ControllaPresenzaScaglione(DBData, Nothing, ChiaveListino, Prodotto, ValiditaDa, ValiditaA, UnitaMisura, QuantitaScaglione)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaPresenzaScaglione"
        End Try
    End Function

    ''' <summary>
    ''' Verifica la presenza di uno scaglione sul listino
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="ChiaveListino"></param>
    ''' <param name="Prodotto"></param>
    ''' <param name="ValiditaDa"></param>
    ''' <param name="ValiditaA"></param>
    ''' <param name="UnitaMisura"></param>
    ''' <param name="QuantitaScaglione"></param>
    ''' <returns>"" Ok!; at_scaglionegiapresente lo scaglione è già presente nel sistema, er_ControllaPresenzaScaglione errore generico</returns>
    ''' <remarks></remarks>
    Public Function ControllaPresenzaScaglione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveListino As Integer, ByVal Prodotto As String, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, ByVal UnitaMisura As String, ByVal QuantitaScaglione As Decimal) As String
        Try
            ' COUNT never returns NULL, so the result is always a number that can be compared
            ' below.
            Dim Query As String = "SELECT COALESCE(COUNT(*), 0) FROM dt_listin_rows WHERE CHIAVELISTINO=" & ChiaveListino
            Query = Query & " AND PRODOTTO=?"
            Query = Query & " AND VALIDITADA=" & ValiditaDa
            Query = Query & " AND VALIDITAA=" & ValiditaA
            Query = Query & " AND UNITAMISURA = ?"
            ' As in the quantity check, the culture's decimal comma is turned into a dot for the
            ' SQL literal.
            Query = Query & " AND QUANTITASCAGLIONE=" & QuantitaScaglione.ToString.Replace(",", ".")

            Dim DBCmd As Odbc.OdbcCommand = Nothing

            ' With a transaction the count includes rows inserted earlier in the same transaction
            ' and not yet committed.
            If DBDataTran Is Nothing Then
                DBCmd = New Odbc.OdbcCommand(Query, DBdata)
            Else
                DBCmd = New Odbc.OdbcCommand(Query, DBdata, DBDataTran)
            End If

            DBCmd.Parameters.AddWithValue("PRODOTTO", Prodotto & "")
            DBCmd.Parameters.AddWithValue("UNITAMISURA", UnitaMisura & "")

            Dim retval As Object = DBCmd.ExecuteScalar

            ' retval is an Object, so the comparison with 0 is resolved at run time on the count
            ' returned.
            If retval > 0 Then
                Return "at_scaglionegiapresente"
            End If

            Return "" 'Nessuno scaglione con i dati in ingresso, quindi non lo può trovare

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaPresenzaScaglione"
        End Try
    End Function

    ''' <summary>
    ''' Inserisce un nuovo scaglione
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InserisciScaglione(ByVal ChiaveRiga As Integer, ByVal QuantitaScaglione As Decimal, _
                                       ByVal PrezzoUnitario As Decimal, ByVal Sconto1 As Decimal, _
                                       ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, _
                                       ByVal ProvvigioneAgente As Decimal, ByVal ProvvigioneCapozona As Decimal, _
                                       ByVal ProvvigioneNegozio As Decimal, _
                                       ByVal CodiceScontoIncodizionato As String, _
                                       ByVal NonConsiderareScontoIncondizionato As Boolean) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim Trans As Odbc.OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Reading the tier number and inserting the row share one transaction, so both are
            ' committed or rolled back together.
            Trans = DBData.BeginTransaction

            If Not InserisciScaglione(DBData, Trans, ChiaveRiga, _
                                      QuantitaScaglione, PrezzoUnitario, _
                                      Sconto1, Sconto2, Sconto3, _
                                      ProvvigioneAgente, _
                                      ProvvigioneCapozona, _
                                      ProvvigioneNegozio, _
                                      CodiceScontoIncodizionato, _
                                      NonConsiderareScontoIncondizionato) Then
                ' The inner method logs its own error and returns False. Throwing here sends
                ' control to the Catch, which rolls back, so a failed insert leaves nothing
                ' committed.
                Throw New Exception("er_InserisciScaglione_" & ChiaveRiga)
            End If


            Trans.Commit()

            DBData.Close()

            Return True

        Catch ex As Exception
            ' Trans stays Nothing when Open or BeginTransaction fails, and in that case there is
            ' nothing to roll back.
            If Not Trans Is Nothing Then
                Trans.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserisce una nuovo scaglione
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InserisciScaglione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                       ByVal ChiaveRiga As Integer, ByVal QuantitaScaglione As Decimal, _
                                       ByVal PrezzoUnitario As Decimal, ByVal Sconto1 As Decimal, _
                                       ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, _
                                       ByVal ProvvigioneAgente As Decimal, ByVal ProvvigioneCapozona As Decimal, _
                                       ByVal ProvvigioneNegozio As Decimal, _
                                       ByVal CodiceScontoIncodizionato As String, _
                                       ByVal NonConsiderareScontoIncondizionato As Boolean) As Boolean
        Try

            ' Only the first tier returned for the row is used, to copy its list, product,
            ' validity and unit. If the list is empty, indexing it throws and the method returns
            ' False.
            Dim aScaglione As Scaglione = RecuperaScaglioni(DBdata, DBdataTran, ChiaveRiga, False)(0)

            Dim Query As String

            ' Tier numbers run per list, product and validity range, and rows with a NULL or empty
            ' DITTA count as well as the current company's. The unit of measure is not part of
            ' this filter.
            Query = "SELECT MAX(NUMEROSCAGLIONE) FROM dt_listin_rows WHERE (DITTA IS NULL OR DITTA=? OR DITTA='') AND PRODOTTO=? AND CHIAVELISTINO=" & aScaglione.ChiaveListino
            Query = Query & " AND VALIDITADA=" & aScaglione.ValiditaDa & " AND VALIDITAA=" & aScaglione.ValiditaA
            ' This command is always bound to the given transaction, so the numbering and the
            ' insert see the same uncommitted state.
            Dim DBCmd As New Odbc.OdbcCommand(Query, DBdata, DBdataTran)
            DBCmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            DBCmd.Parameters.AddWithValue("PRODOTTO", aScaglione.Prodotto & "")
            ' A MAX over no rows gives DBNull, and appending "" turns it into an empty string.
            ' That case is tested just below.
            Dim NumeroScaglione As String = DBCmd.ExecuteScalar & ""
            Dim NewNumeroScaglione As Integer = 1

            ' Example: with existing tiers 1, 2 and 3 the new tier gets 4. When no tier exists,
            ' numbering starts at 1.
            If Not NumeroScaglione = "" Then 'Se massimo è definito determino chiave successiva
                NewNumeroScaglione = Integer.Parse(NumeroScaglione) + 1
            End If

            ' A result that is not greater than zero counts as a failed insert. The exception
            ' makes this method return False.
            If Not InserisciRiga_Dati(DBdata, DBdataTran, aScaglione.ChiaveListino, aScaglione.Prodotto, _
                                       aScaglione.ValiditaDa, aScaglione.ValiditaA, aScaglione.UnitaMisura, _
                                       NewNumeroScaglione, QuantitaScaglione, PrezzoUnitario, _
                                       Sconto1, Sconto2, Sconto3, _
                                       ProvvigioneAgente, _
                                       ProvvigioneCapozona, _
                                       ProvvigioneNegozio, _
                                       CodiceScontoIncodizionato, _
                                       NonConsiderareScontoIncondizionato) > 0 Then
                Throw New Exception("er_InserisciRiga_Dati")
            End If


            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Funzione che modifica uno scaglione all'interno della tabella dt_listin_rows
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModificaScaglione(ByVal ChiaveScaglione As Integer, ByVal QuantitaScaglione As Decimal, _
                                ByVal PrezzoUnitario As Decimal, ByVal Sconto1 As Decimal, _
                                ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, _
                                ByVal ProvvigioneAgente As Decimal, ByVal ProvvigioneCapozona As Decimal, _
                                ByVal ProvvigioneNegozio As Decimal, _
                                ByVal CodiceScontoIncodizionato As String) As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim TRANS As Odbc.OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            TRANS = DBData.BeginTransaction

            If Not ModificaScaglione(DBData, TRANS, ChiaveScaglione, _
                                        QuantitaScaglione, PrezzoUnitario, _
                                        Sconto1, Sconto2, Sconto3, _
                                        ProvvigioneAgente, _
                                        ProvvigioneCapozona, _
                                        ProvvigioneNegozio, _
                                        CodiceScontoIncodizionato) Then
                ' Throwing routes a False result to the rollback in the Catch. The tier key in the
                ' message identifies the record in the log.
                Throw New Exception("er_ModificaScaglione_" & ChiaveScaglione)
            End If

            TRANS.Commit()

            DBData.Close()

            Return True

        Catch ex As Exception
            If Not TRANS Is Nothing Then
                TRANS.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Funzione che modifica uno scaglione all'interno della tabella dt_listin_rows
    '''
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModificaScaglione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                ByVal ChiaveScaglione As Integer, ByVal QuantitaScaglione As Decimal, _
                                ByVal PrezzoUnitario As Decimal, ByVal Sconto1 As Decimal, _
                                ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, _
                                ByVal ProvvigioneAgente As Decimal, ByVal ProvvigioneCapozona As Decimal, _
                                ByVal ProvvigioneNegozio As Decimal, _
                                ByVal CodiceScontoIncodizionato As String) As Boolean

        Try

            Dim Query As String = "UPDATE dt_listin_rows "
            ' The two "?" placeholders are filled in order by PWUTENTE and then PWPROGRAMMA below.
            ' A new placeholder in the SET list must be added to the parameters in the same
            ' position.
            Query = Query & " SET PWDATA=CURRENT_TIMESTAMP,"
            Query = Query & " PWUTENTE=?,"
            Query = Query & " PWPROGRAMMA=?,"
            ' Every numeric value is rounded to 6 decimals and written with a dot as separator, so
            ' 1.23456789 is stored as 1.234568.
            Query = Query & " QUANTITASCAGLIONE=" & Math.Round(QuantitaScaglione, 6).ToString.Replace(",", ".") & ","
            Query = Query & " PREZZOUNITARIO=" & Math.Round(PrezzoUnitario, 6).ToString.Replace(",", ".") & ","
            Query = Query & " SCONTO1=" & Math.Round(Sconto1, 6).ToString.Replace(",", ".") & ","
            Query = Query & " SCONTO2=" & Math.Round(Sconto2, 6).ToString.Replace(",", ".") & ","
            Query = Query & " SCONTO3=" & Math.Round(Sconto3, 6).ToString.Replace(",", ".") & ","
            Query = Query & " PROVVIGIONEAGENTE=" & Math.Round(ProvvigioneAgente, 6).ToString.Replace(",", ".") & ","
            Query = Query & " PROVVIGIONECAPOZONA=" & Math.Round(ProvvigioneCapozona, 6).ToString.Replace(",", ".") & ","
            Query = Query & " PROVVIGIONENEGOZIO=" & Math.Round(ProvvigioneNegozio, 6).ToString.Replace(",", ".") & ","
            ' A Nothing discount code is written as an empty string between quotes.
            Query = Query & " SCONTOINCONDIZIONATO='" & Utility.ValidateString(If(CodiceScontoIncodizionato, ""), MatchType.NoSqlPar) & "'"
            Query = Query & " WHERE CHIAVE=" & ChiaveScaglione

            Dim DBCmd As New Odbc.OdbcCommand(Query, DBdata, DBdataTran)
            DBCmd.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            DBCmd.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")

            ' Exactly one row must change. No match for the key, or more than one, is treated as
            ' failure, so the wrapper rolls back.
            If DBCmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaScaglione")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina uno scaglione
    ''' </summary>
    ''' <param name="ChiaveScaglione"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaScaglione(ByVal ChiaveScaglione As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim Trans As Odbc.OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Trans = DBData.BeginTransaction

            If Not EliminaScaglione(DBData, Trans, ChiaveScaglione) Then
                ' Same pattern as the other wrappers: a False result is turned into an exception
                ' so the transaction is rolled back.
                Throw New Exception("er_EliminaScaglione_" & ChiaveScaglione)
            End If

            Trans.Commit()

            DBData.Close()

            Return True

        Catch ex As Exception
            If Not Trans Is Nothing Then
                Trans.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Elimina uno scaglione
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ChiaveScaglione"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaScaglione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveScaglione As Integer) As Boolean
        Try
            Dim Condizione As New Specialized.StringCollection

            ' Unlike the numbering query used on insert, this condition matches only rows whose
            ' DITTA equals the current company.
            Condizione.Add("DITTA='" & Login.Azienda & "'")
            Condizione.Add("CHIAVE='" & ChiaveScaglione & "'")

            ' Exactly one deleted row counts as success. Any other count returns False, and the
            ' wrapper then rolls back.
            If Not Utility.DeleteRecord(DBdata, DBdataTran, "dt_listin_rows", Condizione, True) = 1 Then
                Throw New Exception("er_EliminaRiga")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Sezione note riga listino"

    ''' <summary>
    ''' Recupera una riga di commento
    ''' </summary>
    ''' <param name="ChiaveNota">Chiave univoca del commento da recuperare</param>
    ''' <param name="ModalitaRestituzioneNota">Determina la modalità di restituzione della nota RiferimentiHTML andrà eliminato in una prossima release</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaNotaRigaListino(ByVal ChiaveNota As Integer, ByVal ModalitaRestituzioneNota As FunzioniCommenti.ModalitaRestituzioneNota) As FunzioniCommenti.Nota
        Dim DBdata As New Odbc.OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim retval As FunzioniCommenti.Nota = RecuperaNotaRigaListino(DBdata, Nothing, ChiaveNota, ModalitaRestituzioneNota)

            DBdata.Close()

            Return retval

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing is returned on failure, so callers must check for Nothing before using the
            ' note.
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Recupera una riga di commento
    ''' </summary>
    ''' <param name="DBdata">Database di riferimento</param>
    ''' <param name="ChiaveNota">Chiave univoca del commento da recuperare</param>
    ''' <param name="ModalitaRestituzioneNota">Determina la modalità di restituzione della nota RiferimentiHTML andrà eliminato in una prossima release</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaNotaRigaListino(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveNota As Integer, ByVal ModalitaRestituzioneNota As FunzioniCommenti.ModalitaRestituzioneNota) As FunzioniCommenti.Nota
        Try

            Return RecuperaNotaRigaListino(DBdata, Nothing, ChiaveNota, ModalitaRestituzioneNota)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera una riga di commento
    ''' </summary>
    ''' <param name="DBdata">Database di riferimento</param>
    ''' <param name="DBdataTran">Transazione attiva</param>
    ''' <param name="ChiaveNota">Chiave univoca del commento da recuperare</param>
    ''' <param name="ModalitaRestituzioneNota">Determina la modalità di restituzione della nota RiferimentiHTML andrà eliminato in una prossima release</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaNotaRigaListino(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveNota As Integer, ByVal ModalitaRestituzioneNota As FunzioniCommenti.ModalitaRestituzioneNota) As FunzioniCommenti.Nota
        Try
            Dim FC As New FunzioniCommenti(Login)

            Dim Condizione As New Specialized.StringCollection
            ' A note is selected by its own key in dt_listin_rows_note. Filtering by row key is
            ' done in RecuperaNoteRigaListino.
            Condizione.Add("CHIAVE=" & ChiaveNota)

            Return FC.PrelevaNota(DBdata, DBdataTran, "dt_listin_rows_note", ModalitaRestituzioneNota, Condizione, Nothing, True, Nothing)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera le righe di commento
    ''' </summary>
    ''' <param name="ChiaveRiga">Chiave univoca della riga di cui ricercare le note</param>
    ''' <param name="ModalitaRestituzioneNota">Determina la modalità di restituzione della nota RiferimentiHTML andrà eliminato in una prossima release</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaNoteRigaListino(ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzioneNota As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim retval As ArrayList = RecuperaNoteRigaListino(DBdata, Nothing, ChiaveRiga, ModalitaRestituzioneNota)

            DBdata.Close()

            Return retval

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing signals an error here, which lets callers tell a failed read apart from a
            ' row with no notes.
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Recupera le righe di commento
    ''' </summary>
    ''' <param name="DBdata">Database di riferimento</param>
    ''' <param name="ChiaveRiga">Chiave univoca della riga di cui ricercare le note</param>
    ''' <param name="ModalitaRestituzioneNota">Determina la modalità di restituzione della nota RiferimentiHTML andrà eliminato in una prossima release</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaNoteRigaListino(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzioneNota As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try

            Return RecuperaNoteRigaListino(DBdata, Nothing, ChiaveRiga, ModalitaRestituzioneNota)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera le righe di commento
    ''' </summary>
    ''' <param name="DBdata">Database di riferimento</param>
    ''' <param name="DBdataTran">Transazione attiva</param>
    ''' <param name="ChiaveRiga">Chiave univoca della riga di cui ricercare le note</param>
    ''' <param name="ModalitaRestituzioneNota">Determina la modalità di restituzione della nota RiferimentiHTML andrà eliminato in una prossima release</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaNoteRigaListino(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzioneNota As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            Dim FC As New FunzioniCommenti(Login)

            Dim Condizione As New Specialized.StringCollection
            ' All notes linked to the price-list row are selected through CHIAVERIGA.
            Condizione.Add("CHIAVERIGA=" & ChiaveRiga)

            Return FC.PrelevaNote(DBdata, DBdataTran, "dt_listin_rows_note", ModalitaRestituzioneNota, Condizione, Nothing, True, "", "")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserisce una nuova riga di commento
    ''' </summary>
    ''' <param name="ChiaveRiga">Chiave univoca del commento associata alla riga del listino</param>
    ''' <param name="Nota">La nota da inserire</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InserisciNotaRiga(ByVal ChiaveRiga As Integer, ByVal Nota As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' The note is inserted inside its own transaction and committed only if the inner call
            ' returns True.
            DBdataTran = DBdata.BeginTransaction

            If Not InserisciNotaRiga(DBdata, DBdataTran, ChiaveRiga, Nota) Then
                Throw New Exception("er_InserisciNotaRiga")
            End If

            DBdataTran.Commit()

            DBdata.Close()

            Return True

        Catch ex As Exception
            ' DBdataTran is Nothing if the connection could not be opened, so the rollback runs
            ' only after BeginTransaction has succeeded.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserisce una nuova riga di commento
    ''' </summary>
    ''' <param name="DBdata">Database di riferimento</param>
    ''' <param name="DBdataTran">Transazione attiva</param>
    ''' <param name="ChiaveRiga">Chiave univoca della riga del listino associata al commento</param>
    ''' <param name="Nota">La nota da inserire</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InserisciNotaRiga(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal Nota As String) As Boolean
        Try
            Dim FC As New FunzioniCommenti(Login)

            Dim Link As New Hashtable
            ' The hashtable maps the link column CHIAVERIGA to the row key. This is the same
            ' column RecuperaNoteRigaListino filters on.
            Link.Add("CHIAVERIGA", ChiaveRiga)

            ' A result not greater than zero counts as a failed insert, and the wrapper then rolls
            ' back.
            If Not FC.InserisciNuovoCommento(DBdata, DBdataTran, "dt_listin_rows_note", Link, Nota, True, "", False, "", False) > 0 Then
                Throw New Exception("er_InserisciNuovoCommento")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Modifica la riga di commento
    ''' </summary>
    ''' <param name="ChiaveNota">Chiave univoca del commento da modificare</param>
    ''' <param name="Nota">Testo della nota da associare al contatto</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModificaNotaRiga(ByVal ChiaveNota As Integer, ByVal Nota As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If Not ModificaNotaRiga(DBdata, DBdataTran, ChiaveNota, Nota) Then
                Throw New Exception("er_ModificaNotaRiga")
            End If

            DBdataTran.Commit()

            DBdata.Close()

            Return True

        Catch ex As Exception

            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Modifica la riga di commento
    ''' </summary>
    ''' <param name="DBdata">Database di riferimento</param>
    ''' <param name="DBdataTran">Transazione attiva</param>
    ''' <param name="ChiaveNota">Chiave univoca del commento da modificare</param>
    ''' <param name="Nota">Testo della nota da associare al contatto</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModificaNotaRiga(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveNota As Integer, ByVal Nota As String) As Boolean
        Try
            Dim FC As New FunzioniCommenti(Login)

            ' A False result is turned into an exception, so the caller's transaction is rolled
            ' back by InserisciNotaRiga's wrapper pattern in ModificaNotaRiga.
            If Not FC.ModificaCommento(DBdata, DBdataTran, "dt_listin_rows_note", ChiaveNota, Nota, Nothing, False, True) Then
                Throw New Exception("er_modificanota")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Cancella una riga di commento
    ''' </summary>
    ''' <param name="ChiaveNota">Chiave univoca del commento da eliminare</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaNotaRiga(ByVal ChiaveNota As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            ' A False result is raised as an exception, so the delete is rolled back and logged in
            ' the Catch.
            If Not EliminaNotaRiga(DBdata, DBdataTran, ChiaveNota) Then
                Throw New Exception("er_EliminaNotaRiga")
            End If

            DBdataTran.Commit()

            DBdata.Close()

            Return True

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

#End Region

End Class
