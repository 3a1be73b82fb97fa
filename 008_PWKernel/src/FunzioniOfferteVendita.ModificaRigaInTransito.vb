' Edits rows of a sales offer held in the transit table dt_offven_tran. It can delete the rows
' tied to one promotion detail, rewrite every editable field of one row, move a set of rows to
' another price list, and compute a row's discounted unit price. Several public operations come as
' an overload that opens its own connection from Login.DBAziendaString and one that works on a
' caller's connection and transaction, so many edits can share one unit of work. Updating a row
' reads it back first to learn its row type, then passes everything to a private method that
' builds and runs the UPDATE. Every method catches its own exceptions and logs them with
' Login.Utente. Failure is reported as False or 0 instead of an exception, so callers must check
' the return value.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOfferteVendita


    ''' <summary>
    ''' Works inside the caller's connection and transaction. It loads the offer rows for the given
    ''' customer, sales reason and price list, then deletes each row whose Promozione equals
    ''' ChiaveDettaglioPromozione. If no row matches, nothing is deleted and the result is still
    ''' True.
    ''' </summary>
    Public Function EliminaRigheOffertaInTransitoDaPromozione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Cliente As String, ByVal CausaleVendita As String, ChiaveDettaglioPromozione As Integer, ChiaveListino As Integer) As Boolean
        Try
            Dim cRigaOfferta As RigaOffertaInTransito
            Dim cRigheOfferte = RecuperaRigheOffertaVenditeInTransito(DBdata, DBdataTran, Cliente, CausaleVendita, True, FunzioniCommenti.ModalitaRestituzioneNota.Html, ChiaveListino, "")

            For Each cRigaOfferta In cRigheOfferte
                If cRigaOfferta.Promozione = ChiaveDettaglioPromozione Then
                    ' The first failed delete ends the loop through the Catch. Rows deleted before
                    ' it stay deleted within DBdataTran, so the caller decides whether to roll
                    ' back.
                    If Not EliminaRigaOffertaVenditaInTransito(DBdata, DBdataTran, cRigaOfferta) Then Throw New Exception("er_EliminaRigaOffertaVenditaInTransito")
                End If
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Self-contained overload. It opens its own connection, runs the caller-transaction overload
    ''' inside a fresh transaction, and commits only if that call returns True. Any failure rolls
    ''' the transaction back and returns False.
    ''' </summary>
    Public Function ModificaRigaOffertaVenditaInTransito(ByVal ChiaveRiga As Integer, ByVal CodiceProdotto As String,
                                                         ByVal DataConsegnaRichiesta As Integer, ByVal UM As String,
                                                         ByVal Quantita As Decimal, ByVal Prezzo As Decimal,
                                                         ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal,
                                                         ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal,
                                                         ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal,
                                                         ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal,
                                                         ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal,
                                                         ByVal CodiceIva As String,
                                                         ByVal Riferimenti As String, ByVal DataRiferimenti As Integer,
                                                         ByVal Capozona As String, ByVal ProvvigioneCapozona As Decimal,
                                                         ByVal Agente As String, ByVal ProvvigioneAgente As Decimal,
                                                         ByVal Negozio As String, ByVal ProvvigioneNegozio As Decimal,
                                                         ByVal Omaggio As Boolean, ByVal DescProdotto As String, ByVal Promozione As Integer,
                                                         ByVal KKit As Integer,
                                                         ByVal dimensLun As Decimal, ByVal dimensLar As Decimal,
                                                         ByVal dimensAlt As Decimal, ByVal dimensioni As String,
                                                         ByVal volume As Decimal,
                                                         ByVal UMVendita As String,
                                                         ByVal QuantitaVendita As Decimal,
                                                         ByVal PrezzoVendita As Decimal,
                                                         ByVal DataConsegnaPrevista As Integer,
                                                         ByVal Commessa As String,
                                                         ByVal ChiaveListino As Integer, ByVal PrezzoNettoListino As Decimal) As Boolean

        Dim DBdata As Odbc.OdbcConnection = New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' Reading the current row and writing the new values happen in this one transaction,
            ' so they commit or roll back together.
            DBdataTran = DBdata.BeginTransaction

            ' The inner overload reports failure by returning False instead of throwing. Raising
            ' an exception here sends control to the Catch, which rolls back.
            If Not ModificaRigaOffertaVenditaInTransito(DBdata, DBdataTran, ChiaveRiga, CodiceProdotto,
                                                        DataConsegnaRichiesta, UM,
                                                        Quantita, Prezzo, Sconto1,
                                                        Sconto2, Sconto3, Sconto4,
                                                        Sconto5, Sconto6, Sconto7,
                                                        Sconto8, Sconto9, ScontoNC,
                                                        CodiceIva,
                                                        Riferimenti, DataRiferimenti,
                                                        Capozona, ProvvigioneCapozona,
                                                        Agente, ProvvigioneAgente,
                                                        Negozio, ProvvigioneNegozio,
                                                        Omaggio, DescProdotto, Promozione,
                                                        KKit,
                                                        dimensLun, dimensLar,
                                                        dimensAlt, dimensioni,
                                                        volume, UMVendita, QuantitaVendita, PrezzoVendita, DataConsegnaPrevista,
                                                        Commessa, ChiaveListino, PrezzoNettoListino) Then Throw New Exception("er_ModificaRigaOffertaVenditaInTransito")

            DBdataTran.Commit()
            ' Closing here covers the success path. The Finally block closes the connection on
            ' every other path.
            DBdata.Close()

            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing when Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Caller-transaction overload. The row's TipoRiga is not a parameter, so it is read from the
    ''' stored row and passed to the private update together with the new values. Nothing is
    ''' committed here.
    ''' </summary>
    Public Function ModificaRigaOffertaVenditaInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal CodiceProdotto As String,
                                                         ByVal DataConsegnaRichiesta As Integer, ByVal UM As String,
                                                         ByVal Quantita As Decimal, ByVal Prezzo As Decimal,
                                                         ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal,
                                                         ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal,
                                                         ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal,
                                                         ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal,
                                                         ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal,
                                                         ByVal CodiceIva As String,
                                                         ByVal Riferimenti As String, ByVal DataRiferimenti As Integer,
                                                         ByVal Capozona As String, ByVal ProvvigioneCapozona As Decimal,
                                                         ByVal Agente As String, ByVal ProvvigioneAgente As Decimal,
                                                         ByVal Negozio As String, ByVal ProvvigioneNegozio As Decimal,
                                                         ByVal Omaggio As Boolean, ByVal DescProdotto As String, ByVal Promozione As Integer,
                                                         ByVal kkit As Integer,
                                                         ByVal dimensLun As Decimal, ByVal dimensLar As Decimal,
                                                         ByVal dimensAlt As Decimal, ByVal dimensioni As String,
                                                         ByVal volume As Decimal,
                                                         ByVal UMVendita As String,
                                                         ByVal QuantitaVendita As Decimal,
                                                         ByVal PrezzoVendita As Decimal,
                                                         ByVal DataConsegnaPrevista As Integer,
                                                         ByVal Commessa As String,
                                                         ByVal ChiaveListino As Integer, ByVal PrezzoNettoListino As Decimal) As Boolean
        Try
            Dim cRiga As RigaOffertaInTransito

            ' TipoRiga from this read decides whether the update forces Quantita to 1.
            cRiga = RecuperaRigaOffertaVenditaInTransito(DBdata, DBdataTran, ChiaveRiga, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            If Not ModificaRigaOffertaVenditaInTransito_Dati(DBdata, DBdataTran, ChiaveRiga, cRiga.TipoRiga, CodiceProdotto,
                                                             DataConsegnaRichiesta, UM,
                                                             Quantita, Prezzo, Sconto1,
                                                             Sconto2, Sconto3, Sconto4,
                                                             Sconto5, Sconto6, Sconto7,
                                                             Sconto8, Sconto9, ScontoNC,
                                                             CodiceIva,
                                                             Riferimenti, DataRiferimenti,
                                                             Capozona, ProvvigioneCapozona,
                                                             Agente, ProvvigioneAgente,
                                                             Negozio, ProvvigioneNegozio,
                                                             Omaggio, DescProdotto, Promozione, kkit,
                                                             dimensLun, dimensLar,
                                                             dimensAlt, dimensioni,
                                                             volume, UMVendita, QuantitaVendita, PrezzoVendita, DataConsegnaPrevista,
                                                             Commessa, ChiaveListino, PrezzoNettoListino) Then Throw New Exception("er_ModificaRigaOffertaVenditaInTransito_Dati")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Builds one UPDATE that rewrites every editable column of the row keyed by ChiaveRiga and
    ''' stamps the audit columns. The command runs on the caller's connection and transaction. It
    ''' succeeds only when exactly one row is affected.
    ''' </summary>
    Private Function ModificaRigaOffertaVenditaInTransito_Dati(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer, TipoRiga As TipoRigaCicloAttivo, ByVal CodiceProdotto As String,
                                                               ByVal DataConsegnaRichiesta As Integer, ByVal UM As String,
                                                               ByVal Quantita As Decimal, ByVal Prezzo As Decimal,
                                                               ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal,
                                                               ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal,
                                                               ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal,
                                                               ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal,
                                                               ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal,
                                                               ByVal CodiceIva As String,
                                                               ByVal Riferimenti As String, ByVal DataRiferimenti As Integer,
                                                               ByVal Capozona As String, ByVal ProvvigioneCapozona As Decimal,
                                                               ByVal Agente As String, ByVal ProvvigioneAgente As Decimal,
                                                               ByVal Negozio As String, ByVal ProvvigioneNegozio As Decimal,
                                                               ByVal Omaggio As Boolean, ByVal DescProdotto As String, ByVal Promozione As Integer,
                                                               ByVal kkit As Integer,
                                                               ByVal dimensLun As Decimal, ByVal dimensLar As Decimal,
                                                               ByVal dimensAlt As Decimal, ByVal dimensioni As String,
                                                               ByVal volume As Decimal,
                                                               ByVal UMVendita As String,
                                                               ByVal QuantitaVendita As Decimal,
                                                               ByVal PrezzoVendita As Decimal,
                                                               ByVal DataConsegnaPrevista As Integer,
                                                               ByVal Commessa As String,
                                                               ByVal ChiaveListino As Integer, ByVal PrezzoNettoListino As Decimal) As Boolean
        Try
            Dim cmdRecupero As Odbc.OdbcCommand
            Dim SQL As String


            ' Text and reference rows always get a quantity of 1, whatever the caller passed. For
            ' example, Quantita 0 for a text row is stored as 1.
            If TipoRiga = TipoRigaCicloAttivo.Testo OrElse TipoRiga = TipoRigaCicloAttivo.Riferimento Then
                Quantita = 1
            End If

            SQL = "UPDATE dt_offven_tran"
            SQL = SQL & " SET"
            ' PWDATA takes the database's current timestamp. User and program are bound as
            ' parameters further down.
            SQL = SQL & " PWDATA=CURRENT_TIMESTAMP,"
            SQL = SQL & " PWUTENTE=?,"
            SQL = SQL & " PWPROGRAMMA=?,"
            ' String values are written into the SQL inside quotes after Utility.ValidateString.
            ' Appending "" turns a Nothing argument into an empty string before validation. Only
            ' PWUTENTE, PWPROGRAMMA and CODICEIVA are sent as bound parameters.
            SQL = SQL & " CODICEARTICOLO='" & Utility.ValidateString(CodiceProdotto & "", MatchType.Stringa) & "',"
            SQL = SQL & " DESCRIZIONEARTICOLO='" & Utility.ValidateString(DescProdotto & "", MatchType.Stringa) & "',"
            SQL = SQL & " DATACONSEGNARICHIESTA=" & DataConsegnaRichiesta & ","
            SQL = SQL & " UM='" & Utility.ValidateString(UM & "", MatchType.Stringa) & "',"
            ' Each decimal is rounded to 6 places, and any comma becomes a dot, so the literal
            ' stays valid SQL under a culture with a comma decimal separator. For example,
            ' 12.3456789 rounds to 12.345679; an Italian culture formats it as "12,345679", which
            ' becomes "12.345679".
            SQL = SQL & " QUANTITA=" & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            SQL = SQL & " PREZZO=" & Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
            SQL = SQL & " SCONTO1=" & Math.Round(Sconto1, 6).ToString.Replace(",", ".") & ","
            SQL = SQL & " SCONTO2=" & Math.Round(Sconto2, 6).ToString.Replace(",", ".") & ","
            SQL = SQL & " SCONTO3=" & Math.Round(Sconto3, 6).ToString.Replace(",", ".") & ","
            SQL = SQL & " SCONTO4=" & Math.Round(Sconto4, 6).ToString.Replace(",", ".") & ","
            SQL = SQL & " SCONTO5=" & Math.Round(Sconto5, 6).ToString.Replace(",", ".") & ","
            SQL = SQL & " SCONTO6=" & Math.Round(Sconto6, 6).ToString.Replace(",", ".") & ","
            SQL = SQL & " SCONTO7=" & Math.Round(Sconto7, 6).ToString.Replace(",", ".") & ","
            SQL = SQL & " SCONTO8=" & Math.Round(Sconto8, 6).ToString.Replace(",", ".") & ","
            SQL = SQL & " SCONTO9=" & Math.Round(Sconto9, 6).ToString.Replace(",", ".") & ","
            SQL = SQL & " SCONTONC=" & Math.Round(ScontoNC, 6).ToString.Replace(",", ".") & ","
            SQL = SQL & " RIFERIMENTICLIENTE='" & Utility.ValidateString(Riferimenti & "", MatchType.Stringa) & "',"
            SQL = SQL & " CODICEIVA=?,"
            ' Integer dates are written straight into the SQL with no quotes or conversion.
            SQL = SQL & " DATARIFERIMENTICLIENTE=" & DataRiferimenti & ","
            SQL = SQL & " CAPOZONA='" & Utility.ValidateString(Capozona & "", MatchType.Stringa) & "',"
            SQL = SQL & " PROVVIGIONECAPOZONA=" & Math.Round(ProvvigioneCapozona, 6).ToString.Replace(",", ".") & ","
            SQL = SQL & " AGENTE='" & Utility.ValidateString(Agente & "", MatchType.Stringa) & "',"
            SQL = SQL & " PROVVIGIONEAGENTE=" & Math.Round(ProvvigioneAgente, 6).ToString.Replace(",", ".") & ","
            SQL = SQL & " NEGOZIO='" & Utility.ValidateString(Negozio & "", MatchType.Stringa) & "',"
            SQL = SQL & " PROVVIGIONENEGOZIO=" & Math.Round(ProvvigioneNegozio, 6).ToString.Replace(",", ".") & ","
            ' The database stores the Boolean gift flag as the integer returned by
            ' Utility.Convert_BooleanToInt.
            SQL = SQL & " OMAGGIO=" & Utility.Convert_BooleanToInt(Omaggio) & ","
            SQL = SQL & " PROMOZIONE=" & Promozione & ","
            SQL = SQL & " KKIT = " & kkit & ","
            SQL = SQL & " DIMENSLUN=" & Math.Round(dimensLun, 6).ToString.Replace(",", ".") & ","
            SQL = SQL & " DIMENSLAR=" & Math.Round(dimensLar, 6).ToString.Replace(",", ".") & ","
            SQL = SQL & " DIMENSALT=" & Math.Round(dimensAlt, 6).ToString.Replace(",", ".") & ","
            SQL = SQL & " VOLUME=" & Math.Round(volume, 6).ToString.Replace(",", ".") & ","
            SQL = SQL & " DIMENSIONI='" & Utility.ValidateString(dimensioni & "", MatchType.Stringa) & "',"
            SQL = SQL & " UMVEN='" & Utility.ValidateString(UMVendita & "", MatchType.Stringa) & "',"
            SQL = SQL & " QTAVEN=" & Math.Round(QuantitaVendita, 6).ToString.Replace(",", ".") & ","
            SQL = SQL & " PRZVEN=" & Math.Round(PrezzoVendita, 6).ToString.Replace(",", ".") & ","
            SQL = SQL & " COMMESSA='" & Utility.ValidateString(Commessa & "", MatchType.Stringa) & "',"
            SQL = SQL & " DATACONSPREVISTA=" & DataConsegnaPrevista & ","
            SQL = SQL & " CHIAVELISTINO=" & ChiaveListino & ","
            SQL = SQL & " PRZNETTOLISTINO=" & Math.Round(PrezzoNettoListino, 6).ToString.Replace(",", ".")
            ' The WHERE clause uses the single row key, so at most the one intended row is
            ' touched.
            SQL = SQL & " WHERE CHIAVE=" & ChiaveRiga

            ' Passing DBdataTran enlists the command in the caller's transaction. Without it, an
            ' ODBC command on a connection with an open transaction would fail.
            cmdRecupero = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
            ' ODBC binds "?" placeholders by position and ignores parameter names. The
            ' AddWithValue order must match the order in the SQL: user, program, then VAT code.
            ' Adding a placeholder earlier in the SQL would shift every binding after it.
            cmdRecupero.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmdRecupero.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            cmdRecupero.Parameters.AddWithValue("@CODICEIVA", CodiceIva & "")

            ' A result of 0 (key not found) or more than 1 counts as failure, and the method
            ' returns False.
            If Not cmdRecupero.ExecuteNonQuery = 1 Then Throw New Exception("er_ModificaRigaOffertaVenditaInTransito_Dati")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets CHIAVELISTINO on every row whose key appears in the comma-separated ChiaviRiga. It
    ''' works inside the caller's connection and transaction and also stamps the audit columns.
    ''' </summary>
    Public Function ModificalistinoOffertaVenditaInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaviRiga As String, ByVal ChiaveListino As Integer) As Boolean
        Try
            Dim cmdRecupero As Odbc.OdbcCommand
            Dim SQL As String
            Dim Chiavi As New System.Collections.Generic.List(Of Integer)

            ' Each token is trimmed and parsed with the invariant culture, so "12, 15,20" gives
            ' 12, 15 and 20. An empty ChiaviRiga or a non-numeric token makes Integer.Parse throw
            ' before any SQL runs, so the method returns False. Duplicate keys are kept as
            ' repeated values.
            For Each sChiave As String In ChiaviRiga.Split(","c)
                Chiavi.Add(Integer.Parse(sChiave.Trim, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture))
            Next

            SQL = "UPDATE dt_offven_tran"
            SQL = SQL & " SET"
            SQL = SQL & " PWDATA=CURRENT_TIMESTAMP,"
            SQL = SQL & " PWUTENTE=?,"
            SQL = SQL & " PWPROGRAMMA=?,"
            SQL = SQL & " CHIAVELISTINO=" & ChiaveListino
            ' One placeholder is generated per key, so three keys produce "IN (?,?,?)". Only
            ' ChiaveListino is inlined.
            SQL = SQL & " WHERE CHIAVE IN (" & String.Join(",", Chiavi.ConvertAll(Function(c) "?")) & ")"

            cmdRecupero = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
            cmdRecupero.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmdRecupero.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Keys are bound after the two audit parameters and in list order, matching the
            ' positions of their placeholders.
            For i As Integer = 0 To Chiavi.Count - 1
                cmdRecupero.Parameters.AddWithValue("@CHIAVE" & i, Chiavi(i))
            Next

            ' Unlike the single-row update, any non-negative count is accepted. Keys that match no
            ' row still return True.
            If cmdRecupero.ExecuteNonQuery < 0 Then Throw New Exception("er_ModificalistinoOffertaVenditaInTransito_Dati_" & ChiaviRiga)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection without a transaction and returns the discounted unit price of the
    ''' given row. On an exception it logs and falls through, so the function returns the Decimal
    ''' default of 0.
    ''' </summary>
    Public Function CalcolaPrezzoScontatoRigaOffertaInTransito(ByVal ChiaveRigaOffertaInTransito As Integer) As Decimal
        Dim DBdata As Odbc.OdbcConnection = New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' Nothing as the transaction means the row is read outside any transaction.
            Dim mTotaleOffertaVenditaInTransito As Decimal = CalcolaPrezzoScontatoRigaOffertaInTransito(DBdata, Nothing, ChiaveRigaOffertaInTransito)

            DBdata.Close()
            Return mTotaleOffertaVenditaInTransito
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers that have an open connection but no transaction. Errors are logged, and the
    ''' result is then 0.
    ''' </summary>
    Public Function CalcolaPrezzoScontatoRigaOffertaInTransito(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveRigaOffertaInTransito As Integer) As Decimal
        Try
            Return CalcolaPrezzoScontatoRigaOffertaInTransito(DBdata, Nothing, ChiaveRigaOffertaInTransito)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Function

    ''' <summary>
    ''' Reads the row on the caller's connection and transaction, then delegates the arithmetic to
    ''' the overload that takes a row object.
    ''' </summary>
    Public Function CalcolaPrezzoScontatoRigaOffertaInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRigaOffertaInTransito As Integer) As Decimal
        Try
            Dim cRigaOfferta As RigaOffertaInTransito

            cRigaOfferta = RecuperaRigaOffertaVenditaInTransito(DBdata, DBdataTran, ChiaveRigaOffertaInTransito, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            Return CalcolaPrezzoScontatoRigaOffertaInTransito(cRigaOfferta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Function

    ''' <summary>
    ''' Returns the unit price after discounts, ignoring quantity. A gift row gives 0. Otherwise
    ''' Sconto1 to Sconto9 are applied in order as percentages, each on the result of the previous
    ''' one. For example, Prezzo 100 with Sconto1 10 and Sconto2 5 gives 90, then 85.5, not 85.
    ''' ScontoNC is not applied.
    ''' </summary>
    Public Function CalcolaPrezzoScontatoRigaOffertaInTransito(ByVal RigaOfferta As RigaOffertaInTransito) As Decimal
        Try
            Dim mTotaleRigaOffertaVenditaInTransito As Decimal = 0

            If RigaOfferta.Omaggio = False Then
                mTotaleRigaOffertaVenditaInTransito = RigaOfferta.Prezzo

                ' A zero price stays 0, so the discount steps are skipped.
                If mTotaleRigaOffertaVenditaInTransito <> 0 Then
                    ' A discount of 0 leaves the running value unchanged, so each step is skipped
                    ' unless its discount is non-zero.
                    If RigaOfferta.Sconto1 <> 0 Then mTotaleRigaOffertaVenditaInTransito = mTotaleRigaOffertaVenditaInTransito - (mTotaleRigaOffertaVenditaInTransito * RigaOfferta.Sconto1 / 100)
                    If RigaOfferta.Sconto2 <> 0 Then mTotaleRigaOffertaVenditaInTransito = mTotaleRigaOffertaVenditaInTransito - (mTotaleRigaOffertaVenditaInTransito * RigaOfferta.Sconto2 / 100)
                    If RigaOfferta.Sconto3 <> 0 Then mTotaleRigaOffertaVenditaInTransito = mTotaleRigaOffertaVenditaInTransito - (mTotaleRigaOffertaVenditaInTransito * RigaOfferta.Sconto3 / 100)
                    If RigaOfferta.Sconto4 <> 0 Then mTotaleRigaOffertaVenditaInTransito = mTotaleRigaOffertaVenditaInTransito - (mTotaleRigaOffertaVenditaInTransito * RigaOfferta.Sconto4 / 100)
                    If RigaOfferta.Sconto5 <> 0 Then mTotaleRigaOffertaVenditaInTransito = mTotaleRigaOffertaVenditaInTransito - (mTotaleRigaOffertaVenditaInTransito * RigaOfferta.Sconto5 / 100)
                    If RigaOfferta.Sconto6 <> 0 Then mTotaleRigaOffertaVenditaInTransito = mTotaleRigaOffertaVenditaInTransito - (mTotaleRigaOffertaVenditaInTransito * RigaOfferta.Sconto6 / 100)
                    If RigaOfferta.Sconto7 <> 0 Then mTotaleRigaOffertaVenditaInTransito = mTotaleRigaOffertaVenditaInTransito - (mTotaleRigaOffertaVenditaInTransito * RigaOfferta.Sconto7 / 100)
                    If RigaOfferta.Sconto8 <> 0 Then mTotaleRigaOffertaVenditaInTransito = mTotaleRigaOffertaVenditaInTransito - (mTotaleRigaOffertaVenditaInTransito * RigaOfferta.Sconto8 / 100)
                    If RigaOfferta.Sconto9 <> 0 Then mTotaleRigaOffertaVenditaInTransito = mTotaleRigaOffertaVenditaInTransito - (mTotaleRigaOffertaVenditaInTransito * RigaOfferta.Sconto9 / 100)
                End If
            End If

            Return mTotaleRigaOffertaVenditaInTransito
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' New Decimal is 0, the same value the other overloads return after an exception.
            Return New Decimal
        End Try
    End Function

End Class
