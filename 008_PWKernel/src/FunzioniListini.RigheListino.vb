' Manages the price-list rows stored in dt_listin_rows. It checks that validity ranges do not
' overlap, checks whether a list has a row covering a given validity value, and inserts, modifies
' and deletes rows together with their notes in dt_listin_rows_note. Each public overload without
' a connection opens one from Login.DBAziendaString and, for writes, begins a transaction. It then
' calls the overload that takes the connection and transaction, commits on True, rolls back on any
' exception and closes the connection in Finally. The inner overloads log exceptions through
' Utility.LogRecord and return a failure value instead of throwing, so the wrappers turn False
' into an exception to reach the rollback. Rows sharing list, product, unit and both validity
' bounds act as one group of Scaglione tiers: a modification rewrites the shared fields across the
' group, and a deletion removes the whole group.
Imports System.IO
Imports System.IO.File
Imports System.Data.Odbc
Imports System.Math

Partial Public Class FunzioniListini

    ''' <summary>
    ''' Controlla che la validità della riga non si sovrapponga ad altre righe dello stesso listino, prodotto e unità di misura.
    ''' </summary>
    ''' <param name="DBdata">Database già aperto</param>
    ''' <param name="DBDataTran">Transazione aperta, oppure Nothing.</param>
    Public Function ControllaValidita(ByRef DBdata As Data.Odbc.OdbcConnection, _
                                            ByRef DBDataTran As Data.Odbc.OdbcTransaction, _
                                            ByVal ChiaveListino As Integer, _
                                            ByVal Prodotto As String, _
                                            ByVal ValiditaDa As Integer, _
                                            ByVal ValiditaA As Integer, _
                                            ByVal UnitaMisura As String, _
                                            Optional ByVal ChiaveRiga As Integer = 0, _
                                            Optional ByVal ControllaValiditaEsatta As Boolean = False) _
                                            As String

        ' The result is a key string. An empty string means no overlap. Keys starting with "at_"
        ' are validation outcomes, and "er_controllovalidita" means the check itself failed and
        ' was logged.
        Try
            ' A reversed range is rejected before any database access. For example, ValiditaDa 10
            ' with ValiditaA 5 returns "at_validitaerrata". A start of 0 passes this test for any
            ' non-negative end and is handled further down.
            If ValiditaDa > ValiditaA Then Return "at_validitaerrata"

            ' Holds the comma-separated keys of the tiers belonging to the row being edited. They
            ' are excluded from the count so an existing row does not collide with itself.
            Dim Scaglioni As String = ""
            If ChiaveRiga > 0 Then
                Dim ListaScaglioni As ArrayList = RecuperaScaglioni(DBdata, DBDataTran, ChiaveRiga, False)
                For Each dt As Object In ListaScaglioni
                    Dim Scag As Scaglione
                    ' A Nothing entry is replaced by a new Scaglione instead of being skipped, so
                    ' its Chiave is still appended to the list.
                    If dt Is Nothing Then Scag = New Scaglione Else Scag = DirectCast(dt, Scaglione)
                    ' When the caller passes 0 as start, the start of the first tier is used.
                    ' Later tiers leave it alone because ValiditaDa is no longer zero after that.
                    If ValiditaDa = 0 Then ValiditaDa = Scag.ValiditaDa
                    Scaglioni &= CType(Scag.Chiave, String) & ","
                Next
                ' Drops the trailing separator left by the loop, so "12,13," becomes "12,13" and
                ' forms a valid IN list.
                If Scaglioni.EndsWith(",") Then Scaglioni = Scaglioni.TrimEnd(",")
            End If
            ' A start that is still zero (no row key given, or tiers whose own start is 0) aborts
            ' the check. The exception is caught below, logged, and returned as
            ' "er_controllovalidita".
            If ValiditaDa = 0 Then Throw New Exception("ER_validita0_" & CType(ChiaveListino, String) & "_riga_" & CType(ChiaveRiga, String))

            ' This is the usual interval intersection test. A stored range [VALIDITADA, VALIDITAA]
            ' overlaps the new [ValiditaDa, ValiditaA] when stored start <= new end and stored end
            ' >= new start. For example, stored 5–10 and new 10–15 overlap because 5 <= 15 and 10
            ' >= 10, while new 11–15 does not.
            Dim Sql As String = "SELECT COUNT(*) FROM dt_listin_rows WHERE CHIAVELISTINO=" & ChiaveListino
            ' ODBC binds ? markers by position, not by name. The two parameters added below must
            ' therefore stay in the order product, then unit, matching these markers.
            Sql &= " AND PRODOTTO=?"
            Sql &= " AND UNITAMISURA=?"
            Sql &= " AND VALIDITADA <= " & ValiditaA & " AND VALIDITAA >= " & ValiditaDa
            ' With the exact flag set, rows having exactly the same bounds are not counted, so
            ' tiers of one group can share a range. For example, against stored 5–10, a new 5–10
            ' is ignored but a new 5–12 still counts.
            If ControllaValiditaEsatta Then
                Sql &= " AND NOT (VALIDITADA = " & ValiditaDa & " AND VALIDITAA = " & ValiditaA & ")"
            End If
            ' Reads as "the list is not blank". The exclusion clause is added only when at least
            ' one tier key was collected.
            If (Scaglioni Is Nothing OrElse Scaglioni.Trim = "") = False Then
                Sql &= " AND ("
                Sql &= " CHIAVE NOT IN(" & Scaglioni & ")"
                Sql &= " )"
            End If

            ' The command joins the caller's transaction when one is given. This lets it run on a
            ' connection that has a pending local transaction, and lets it see rows written
            ' earlier in that transaction.
            Dim DBCmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DBCmd = New OdbcCommand(Sql, DBdata)
            Else
                DBCmd = New Odbc.OdbcCommand(Sql, DBdata, DBDataTran)
            End If
            ' A Nothing product or unit is bound as an empty string, so it matches rows whose
            ' value is empty instead of binding a null.
            DBCmd.Parameters.AddWithValue("@Prodotto", If(Prodotto, ""))
            DBCmd.Parameters.AddWithValue("@UnitaMisura", If(UnitaMisura, ""))
            ' ExecuteScalar returns an Object that is compared late-bound with 0. Any count above
            ' zero means at least one other row overlaps.
            If DBCmd.ExecuteScalar > 0 Then Return "at_sovvrapposizionevalidita"
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllovalidita"
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection without a transaction and delegates to the four-argument overload.
    ''' Any failure, including failing to open, is logged and yields False, so False stands both for
    ''' "no covering row" and for an error.
    ''' </summary>
    Public Function ControllaValiditaListinoInData(ByVal ChiaveListino As Integer, ByVal Validita As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' A local is used because the callee takes the transaction ByRef. Nothing means the
            ' query runs outside any transaction.
            Dim Transaz As OdbcTransaction = Nothing
            Dim Ris As Boolean = ControllaValiditaListinoInData(DBdata, Transaz, ChiaveListino, Validita)
            DBdata.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection even when the delegated call throws. The State check skips the
            ' second Close after the normal path has already closed it.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function


    ''' <summary>
    ''' Overload for an already-open connection used without a transaction. It passes Nothing
    ''' directly to the ByRef parameter.
    ''' </summary>
    Public Function ControllaValiditaListinoInData(ByRef DBData As Data.Odbc.OdbcConnection, _
                                                        ByVal ChiaveListino As Integer, _
                                                        ByVal Validita As Integer) As Boolean

        Try
            Return ControllaValiditaListinoInData(DBData, Nothing, ChiaveListino, Validita)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Returns True when at least one row of the list has a range containing Validita, with both
    ''' ends inclusive. For example, with rows 1–10 and 20–30, Validita 10 gives True and 15 gives
    ''' False. Errors are logged and also give False.
    ''' </summary>
    Public Function ControllaValiditaListinoInData(ByRef DBdata As Data.Odbc.OdbcConnection, _
                                                        ByRef DBDataTran As Data.Odbc.OdbcTransaction, _
                                                        ByVal ChiaveListino As Integer, _
                                                        ByVal Validita As Integer) As Boolean

        Try

            ' Both values are Integers concatenated into the text, so only numeric literals enter
            ' this statement.
            Dim Sql As String = "SELECT COUNT(*) FROM dt_listin_rows WHERE CHIAVELISTINO=" & ChiaveListino
            Sql &= " AND (VALIDITADA<=" & Validita & " AND VALIDITAA>=" & Validita & ")"

            Dim Cmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                Cmd = New OdbcCommand(Sql, DBdata)
            Else
                Cmd = New OdbcCommand(Sql, DBdata, DBDataTran)
            End If
            If Cmd.ExecuteScalar > 0 Then Return True
            Return False

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Inserts a row inside a transaction of its own. Row, note and realignment are committed
    ''' together or rolled back together.
    ''' </summary>
    Public Function InserisciRiga(ByVal ChiaveListino As Integer, _
                                  ByVal Prodotto As String, _
                                  ByVal ValiditaDa As Integer, _
                                  ByVal ValiditaA As Integer, _
                                  ByVal PrezzoUnitario As Decimal, _
                                  ByVal Sconto1 As Decimal, _
                                  ByVal Sconto2 As Decimal, _
                                  ByVal Sconto3 As Decimal, _
                                  ByVal ProvvigioneAgente As Decimal, _
                                  ByVal ProvvigioneCapozona As Decimal, _
                                  ByVal ProvvigioneNegozio As Decimal, _
                                  ByVal Nota As String, _
                                  ByVal RiallineaProdDaGriglia As Boolean, _
                                  ByVal CodiceScontoIncondizionato As String, _
                                  ByVal NonConsiderareScontoIncondizionato As Boolean, _
                                  ByVal UM As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' The inner overload reports failure by returning False. Throwing here sends control
            ' to the Catch, which performs the rollback.
            If InserisciRiga(DBdata, DBdataTran, _
                             ChiaveListino, _
                             Prodotto, _
                             ValiditaDa, _
                             ValiditaA, _
                             PrezzoUnitario, _
                             Sconto1, _
                             Sconto2, _
                             Sconto3, _
                             ProvvigioneAgente, _
                             ProvvigioneCapozona, _
                             ProvvigioneNegozio, _
                             Nota, _
                             RiallineaProdDaGriglia, _
                             CodiceScontoIncondizionato, _
                             NonConsiderareScontoIncondizionato, _
                             UM) = False Then Throw New Exception("er_InserisciRiga")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' Rollback runs only when BeginTransaction was reached. A failure while opening the
            ' connection leaves DBdataTran as Nothing.
            If DBdataTran Is Nothing = False Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Looks up the product, defaults the unit, inserts the row as the first tier, then optionally
    ''' adds a note and realigns the product's lists. This method does not check for overlapping
    ''' ranges itself.
    ''' </summary>
    Public Function InserisciRiga(ByRef DBdata As Data.Odbc.OdbcConnection, _
                                  ByRef DBdataTran As Data.Odbc.OdbcTransaction, _
                                  ByVal ChiaveListino As Integer, _
                                  ByVal CodiceProdotto As String, _
                                  ByVal ValiditaDa As Integer, _
                                  ByVal ValiditaA As Integer, _
                                  ByVal PrezzoUnitario As Decimal, _
                                  ByVal Sconto1 As Decimal, _
                                  ByVal Sconto2 As Decimal, _
                                  ByVal Sconto3 As Decimal, _
                                  ByVal ProvvigioneAgente As Decimal, _
                                  ByVal ProvvigioneCapozona As Decimal, _
                                  ByVal ProvvigioneNegozio As Decimal, _
                                  ByVal Nota As String, _
                                  ByVal RiallineaProdDaGriglia As Boolean, _
                                  ByVal CodiceScontoIncondizionato As String, _
                                  ByVal NonConsiderareScontoIncondizionato As Boolean, _
                                  ByVal UM As String) As Boolean

        Try
            Dim Prod As New FunzioniProdotti(Login)
            Dim Info As FunzioniProdotti.Prodotto = Prod.PrelevaProdotto(DBdata, DBdataTran, CodiceProdotto, False, False)
            ' A blank product code from PrelevaProdotto means the product was not found. The code
            ' logs a verbose record and throws, which is caught below, so nothing is written and
            ' the result is False.
            If Trim(Info.Codice) = "" Then Utility.LogRecord("ProNONTrov", CodiceProdotto, TelnoVan.TelnoVan.LogLevel.Verbose, "PWNET") : Throw New Exception("er_PrelevaProdotto")
            ' A new row always starts as tier 1 with a zero tier quantity.
            Dim Scaglione As Integer = 1
            Dim QuantitaScaglione As Decimal = 0
            ' A blank unit takes the product's default unit. For example, "  " is replaced by
            ' Info.UnitaMisura.
            If Trim(UM) = "" Then
                UM = Info.UnitaMisura
            End If
            Dim ChiaveRiga As Integer = InserisciRiga_Dati(DBdata, DBdataTran, _
                                                           ChiaveListino, _
                                                           CodiceProdotto, _
                                                           ValiditaDa, _
                                                           ValiditaA, _
                                                           UM, _
                                                           Scaglione, _
                                                           QuantitaScaglione, _
                                                           PrezzoUnitario, _
                                                           Sconto1, _
                                                           Sconto2, _
                                                           Sconto3, _
                                                           ProvvigioneAgente, _
                                                           ProvvigioneCapozona, _
                                                           ProvvigioneNegozio, _
                                                           CodiceScontoIncondizionato, _
                                                           NonConsiderareScontoIncondizionato)
            ' InserisciRiga_Dati returns -1 on failure, so any non-positive key aborts before a
            ' note is attached.
            If ChiaveRiga <= 0 Then Throw New Exception("er_InserisciRiga_Dati")

            ' A Nothing note makes Trim throw, which is caught and reported as False. A blank note
            ' adds no comment.
            If Nota.Trim <> "" Then
                Dim FC As New FunzioniCommenti(Login)
                Dim Filtri As New Hashtable
                Filtri.Add("CHIAVERIGA", ChiaveRiga)
                ' The note is linked to the new row through CHIAVERIGA, using the key just
                ' returned.
                Dim IDCommento As Integer = FC.InserisciNuovoCommento(DBdata, DBdataTran, "dt_listin_rows_note", Filtri, Nota, True, "", False, "", False)
                If IDCommento <= 0 Then Throw New Exception("er_InserisciNuovoCommento")
            End If

            ' Realignment runs last and inside the same transaction, so it sees the row and note
            ' written above.
            If RiallineaProdDaGriglia Then
                If RiallineaListiniProdDaGriglia(DBdata, DBdataTran, CodiceProdotto) = False Then Throw New Exception("er_RiallineaLisitniProdDaGriglia")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Inserisce un dt_listin_rows
    ''' </summary>
    ''' <returns>Restituisce la chiave della riga inserita</returns>
    Public Function InserisciRiga_Dati(ByRef DBdata As Data.Odbc.OdbcConnection, _
                                       ByRef DBdataTran As Data.Odbc.OdbcTransaction, _
                                       ByVal ChiaveListino As Integer, _
                                       ByVal Prodotto As String, _
                                       ByVal ValiditaDa As Integer, _
                                       ByVal ValiditaA As Integer, _
                                       ByVal UnitaMisura As String, _
                                       ByVal NumeroScaglione As Integer, _
                                       ByVal QuantitaScaglione As Decimal, _
                                       ByVal PrezzoUnitario As Decimal, _
                                       ByVal Sconto1 As Decimal, _
                                       ByVal Sconto2 As Decimal, _
                                       ByVal Sconto3 As Decimal, _
                                       ByVal ProvvigioneAgente As Decimal, _
                                       ByVal ProvvigioneCapozona As Decimal, _
                                       ByVal ProvvigioneNegozio As Decimal, _
                                       ByVal CodiceScontoIncodizionato As String, _
                                       ByVal NonConsiderareScontoIncondizionato As Boolean) _
                                       As Integer

        ' Returns the key of the new row, or -1 after logging any failure.
        Try
            ' Starts at 1 so that an empty table yields key 1. MAX returns NULL there, which
            ' concatenated with "" gives "" and leaves Ris unchanged.
            Dim Ris As Integer = 1
            Dim sSql As String
            Dim DBCmd As OdbcCommand

            Dim ULKeyRow As String

            ' The new key is MAX(CHIAVE) + 1; for example, max 41 gives 42. FOR UPDATE, issued
            ' inside the caller's transaction, asks the database to hold locks on what was read
            ' until commit, so concurrent inserts do not compute the same key.
            sSql = "SELECT MAX(CHIAVE) FROM dt_listin_rows FOR UPDATE"
            DBCmd = New OdbcCommand(sSql, DBdata, DBdataTran)
            ULKeyRow = DBCmd.ExecuteScalar & ""
            If ULKeyRow <> "" Then Ris = (Int32.Parse(ULKeyRow)) + 1

            'Inserisce il record
            sSql = "INSERT INTO dt_listin_rows (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVELISTINO,PRODOTTO,VALIDITADA,VALIDITAA,UNITAMISURA,NUMEROSCAGLIONE,QUANTITASCAGLIONE,PREZZOUNITARIO,SCONTO1,SCONTO2,SCONTO3,PROVVIGIONEAGENTE,PROVVIGIONECAPOZONA,PROVVIGIONENEGOZIO,SCONTOINCONDIZIONATO,NONCONSIDERARESCONTOINCONDIZIONATO)"
            ' The new row starts with INUSE 0, empty in-use user and program fields, an empty
            ' STATO, and the server's current timestamp as PWDATA.
            sSql &= " VALUES(0,'','',"
            sSql &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            ' Text values pass through Utility.ValidateString before being placed between single
            ' quotes.
            sSql &= "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.FixedLen) & "','',"
            sSql &= Ris & ","
            sSql &= ChiaveListino & ","
            sSql &= "'" & Utility.ValidateString(Prodotto, TelnoVan.TelnoVan.MatchType.FixedLen) & "',"
            sSql &= ValiditaDa & ","
            sSql &= ValiditaA & ","
            sSql &= "'" & Utility.ValidateString(UnitaMisura, TelnoVan.TelnoVan.MatchType.FixedLen) & "',"
            sSql &= NumeroScaglione & ","
            ' Decimals are rounded to six places, and any comma is replaced with a dot so that
            ' locales with a comma decimal separator still produce an SQL numeric literal. For
            ' example, 12,3456789 becomes "12,345679", then "12.345679".
            sSql &= Math.Round(QuantitaScaglione, 6).ToString.Replace(",", ".") & ","
            sSql &= Math.Round(PrezzoUnitario, 6).ToString.Replace(",", ".") & ","
            sSql &= Math.Round(Sconto1, 6).ToString.Replace(",", ".") & ","
            sSql &= Math.Round(Sconto2, 6).ToString.Replace(",", ".") & ","
            sSql &= Math.Round(Sconto3, 6).ToString.Replace(",", ".") & ","
            sSql &= Math.Round(ProvvigioneAgente, 6).ToString.Replace(",", ".") & ","
            sSql &= Math.Round(ProvvigioneCapozona, 6).ToString.Replace(",", ".") & ","
            sSql &= Math.Round(ProvvigioneNegozio, 6).ToString.Replace(",", ".") & ","
            ' The Boolean is stored as the text 'true' or 'false', in lower case.
            sSql &= "'" & Utility.ValidateString(CodiceScontoIncodizionato, TelnoVan.TelnoVan.MatchType.FixedLen) & "','" & NonConsiderareScontoIncondizionato.ToString.ToLower & "')"

            DBCmd = New OdbcCommand(sSql, DBdata, DBdataTran)
            ' Exactly one affected row is required. Any other count throws and yields -1.
            If DBCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_Inserisci")

            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Runs ModificaRiga inside a transaction of its own, so both updates and the note change
    ''' commit or roll back as one unit.
    ''' </summary>
    Public Function ModificaRiga(ByVal ChiaveRiga As Integer, _
                                  ByVal Prodotto As String, _
                                  ByVal ValiditaDa As Integer, _
                                  ByVal ValiditaA As Integer, _
                                  ByVal UnitaMisura As String, _
                                  ByVal QuantitaScaglione As Decimal, _
                                  ByVal PrezzoUnitario As Decimal, _
                                  ByVal Sconto1 As Decimal, _
                                  ByVal Sconto2 As Decimal, _
                                  ByVal Sconto3 As Decimal, _
                                  ByVal ProvvigioneAgente As Decimal, _
                                  ByVal ProvvigioneCapozona As Decimal, _
                                  ByVal ProvvigioneNegozio As Decimal, _
                                  ByVal CodiceScontoIncodizionato As String, _
                                  ByVal NonConsiderareScontoIncondizionato As Boolean, _
                                  ByVal Nota As String, _
                                  ByVal RiallineaProdDaGriglia As Boolean) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If ModificaRiga(DBdata, DBdataTran, _
                            ChiaveRiga, _
                            Prodotto, _
                            ValiditaDa, _
                            ValiditaA, _
                            UnitaMisura, _
                            QuantitaScaglione, _
                            PrezzoUnitario, _
                            Sconto1, _
                            Sconto2, _
                            Sconto3, _
                            ProvvigioneAgente, _
                            ProvvigioneCapozona, _
                            ProvvigioneNegozio, _
                            CodiceScontoIncodizionato, _
                            NonConsiderareScontoIncondizionato, _
                            Nota, _
                            RiallineaProdDaGriglia) = False Then Throw New Exception("er_ModificaRiga_" & CType(ChiaveRiga, String))

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran Is Nothing = False Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Performs two updates. The first rewrites the price, discount and commission fields of the
    ''' single row. The second rewrites product, unit and bounds on every tier of the row's group.
    ''' After that the note is synchronised and, optionally, the lists are realigned.
    ''' </summary>
    Public Function ModificaRiga(ByRef DBdata As Data.Odbc.OdbcConnection, _
                                 ByRef DBdataTran As Data.Odbc.OdbcTransaction, _
                                 ByVal ChiaveRiga As Integer, _
                                  ByVal Prodotto As String, _
                                  ByVal ValiditaDa As Integer, _
                                  ByVal ValiditaA As Integer, _
                                  ByVal UnitaMisura As String, _
                                  ByVal QuantitaScaglione As Decimal, _
                                  ByVal PrezzoUnitario As Decimal, _
                                  ByVal Sconto1 As Decimal, _
                                  ByVal Sconto2 As Decimal, _
                                  ByVal Sconto3 As Decimal, _
                                  ByVal ProvvigioneAgente As Decimal, _
                                  ByVal ProvvigioneCapozona As Decimal, _
                                  ByVal ProvvigioneNegozio As Decimal, _
                                  ByVal CodiceScontoIncodizionato As String, _
                                  ByVal NonConsiderareScontoIncondizionato As Boolean, _
                                  ByVal Nota As String, _
                                  ByVal RiallineaProdDaGriglia As Boolean) As Boolean

        Try
            ' Takes the first tier as the group's representative, capturing the old product, unit
            ' and bounds before any update. The second UPDATE matches on these old values. An
            ' empty list makes the (0) index throw, which is returned as False.
            Dim Scaglione As Scaglione = RecuperaScaglioni(DBdata, DBdataTran, ChiaveRiga, False)(0)

            Dim Sql As String = "UPDATE dt_listin_rows"
            Sql &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql &= " PWUTENTE='" & Login.Utente & "',"
            Sql &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Sql &= " QUANTITASCAGLIONE=" & Math.Round(QuantitaScaglione, 6).ToString.Replace(",", ".") & ","
            Sql &= " PREZZOUNITARIO=" & Math.Round(PrezzoUnitario, 6).ToString.Replace(",", ".") & ","
            Sql &= " SCONTO1=" & Math.Round(Sconto1, 6).ToString.Replace(",", ".") & ","
            Sql &= " SCONTO2=" & Math.Round(Sconto2, 6).ToString.Replace(",", ".") & ","
            Sql &= " SCONTO3=" & Math.Round(Sconto3, 6).ToString.Replace(",", ".") & ","
            Sql &= " PROVVIGIONEAGENTE=" & Math.Round(ProvvigioneAgente, 6).ToString.Replace(",", ".") & ","
            Sql &= " PROVVIGIONECAPOZONA=" & Math.Round(ProvvigioneCapozona, 6).ToString.Replace(",", ".") & ","
            Sql &= " PROVVIGIONENEGOZIO=" & Math.Round(ProvvigioneNegozio, 6).ToString.Replace(",", ".") & ","
            Sql &= " SCONTOINCONDIZIONATO='" & Utility.ValidateString(CodiceScontoIncodizionato, TelnoVan.TelnoVan.MatchType.FixedLen) & "',"
            Sql &= " NONCONSIDERARESCONTOINCONDIZIONATO='" & NonConsiderareScontoIncondizionato.ToString.ToLower & "'"
            Sql &= " WHERE CHIAVE=" & ChiaveRiga
            Dim DBCmd As OdbcCommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            ' Exactly one row must match the key; otherwise the whole modification fails.
            If DBCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaRiga")

            'modifica tutti gli scaglioni
            Sql = "UPDATE dt_listin_rows"
            Sql &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql &= " PWUTENTE='" & Login.Utente & "',"
            Sql &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Sql &= " PRODOTTO='" & Utility.ValidateString(Prodotto, TelnoVan.TelnoVan.MatchType.FixedLen) & "',"
            Sql &= " UNITAMISURA='" & Utility.ValidateString(UnitaMisura, TelnoVan.TelnoVan.MatchType.FixedLen) & "',"
            Sql &= " VALIDITADA=" & ValiditaDa & ","
            Sql &= " VALIDITAA=" & ValiditaA
            ' The WHERE clause uses the old values held in Scaglione, so the group is found even
            ' when the new product, unit or bounds differ. The edited row also matches and
            ' receives the new values.
            Sql &= " WHERE CHIAVELISTINO=" & Scaglione.ChiaveListino
            Sql &= " AND PRODOTTO=?"
            Sql &= " AND VALIDITADA=" & Scaglione.ValiditaDa
            Sql &= " AND VALIDITAA=" & Scaglione.ValiditaA
            Sql &= " AND UNITAMISURA=?"
            DBCmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            ' Parameters are bound in ? order, product then unit, with the old values. Nothing
            ' becomes an empty string.
            DBCmd.Parameters.AddWithValue("@Prodotto", If(Scaglione.Prodotto, ""))
            DBCmd.Parameters.AddWithValue("@UnitaMisura", If(Scaglione.UnitaMisura, ""))
            ' Zero affected rows means the group was not found, which is treated as failure.
            If DBCmd.ExecuteNonQuery <= 0 Then Throw New Exception("er_ModificaTuttiScaglioni")


            'commento
            Dim ChiaveNota As Integer = 0
            Dim FC As New FunzioniCommenti(Login)
            ' PrelevaNota and EliminaCommento take condition strings in a StringCollection, while
            ' InserisciNuovoCommento below takes column-value pairs in a Hashtable.
            Dim Filtri As New Specialized.StringCollection
            Filtri.Add("DITTA='" & Login.Azienda & "'")
            Filtri.Add("CHIAVERIGA=" & ChiaveRiga)
            Dim DatiNota As FunzioniCommenti.Nota = FC.PrelevaNota(DBdata, DBdataTran, "dt_listin_rows_note", FunzioniCommenti.ModalitaRestituzioneNota.TextBox, Filtri, Nothing, True, Nothing)
            ' A Nothing note key leaves ChiaveNota at 0, which is treated as "no existing note".
            If (DatiNota.Chiave Is Nothing) = False Then ChiaveNota = DatiNota.Chiave
            ' There are four cases. An existing note with text is modified. An existing note with
            ' blank text is deleted. No note with text means one is inserted. No note with blank
            ' text means nothing is done.
            If ChiaveNota > 0 Then
                If Nota.Trim <> "" Then
                    If FC.ModificaCommento(DBdata, DBdataTran, "dt_listin_rows_note", ChiaveNota, Nota, Nothing, False, True) = False Then Throw New Exception("er_ModificaCommento")
                Else
                    Filtri = New Specialized.StringCollection
                    Filtri.Add("CHIAVE=" & ChiaveNota)
                    If FC.EliminaCommento(DBdata, DBdataTran, "dt_listin_rows_note", Filtri) = False Then Throw New Exception("er_EliminaCommento")
                End If
            Else
                If Nota.Trim <> "" Then
                    Dim Filtri2 As New Hashtable
                    Filtri2.Add("CHIAVERIGA", ChiaveRiga)
                    Dim IDCommento As Integer = FC.InserisciNuovoCommento(DBdata, DBdataTran, "dt_listin_rows_note", Filtri2, Nota, True, "", False, "", False)
                    If IDCommento <= 0 Then Throw New Exception("er_InserisciNuovoCommento")
                End If
            End If

            If RiallineaProdDaGriglia Then
                ' Realignment uses the new product code passed in, not the one read into
                ' Scaglione.
                If RiallineaListiniProdDaGriglia(DBdata, DBdataTran, Prodotto) = False Then Throw New Exception("er_RiallineaLisitniProdDaGriglia")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Runs EliminaRiga inside a transaction of its own, so the group, its note and its commissions
    ''' are removed together or not at all.
    ''' </summary>
    Public Function EliminaRiga(ByVal ChiaveRiga As Integer, ByVal RiallineaProdDaGriglia As Boolean) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If EliminaRiga(DBdata, DBdataTran, ChiaveRiga, RiallineaProdDaGriglia) = False Then Throw New Exception("er_EliminaRiga")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran Is Nothing = False Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Deletes the whole tier group of the row, then the note and alternative commissions keyed to
    ''' ChiaveRiga, and optionally realigns the lists of the row's product.
    ''' </summary>
    Public Function EliminaRiga(ByRef DBdata As Data.Odbc.OdbcConnection, _
                                ByRef DBdataTran As Data.Odbc.OdbcTransaction, _
                                ByVal ChiaveRiga As Integer, _
                                ByVal RiallineaProdDaGriglia As Boolean) As Boolean

        Try
            Dim FC As New FunzioniCommenti(Login)

            'Elimina lo scaglione
            Dim Scaglione As Scaglione = RecuperaScaglione(DBdata, DBdataTran, ChiaveRiga, False)
            ' A non-positive key means the row was not found, so nothing is deleted.
            If Scaglione.Chiave <= 0 Then Throw New Exception("er_RecuperaScaglione_KRow_" & ChiaveRiga)
            ' These filters rebuild the group identity (company, list, product, bounds, unit), so
            ' every tier sharing it is deleted, not only ChiaveRiga.
            Dim Filtri As New Specialized.StringCollection
            Filtri.Add("DITTA='" & Login.Azienda & "'")
            Filtri.Add("CHIAVELISTINO=" & Scaglione.ChiaveListino)
            Filtri.Add("PRODOTTO='" & Utility.ValidateString(Scaglione.Prodotto, TelnoVan.TelnoVan.MatchType.FixedLen) & "'")
            Filtri.Add("VALIDITADA=" & Scaglione.ValiditaDa)
            Filtri.Add("VALIDITAA=" & Scaglione.ValiditaA)
            Filtri.Add("UNITAMISURA='" & Utility.ValidateString(Scaglione.UnitaMisura, TelnoVan.TelnoVan.MatchType.FixedLen) & "'")
            ' At least one row must be deleted; otherwise the method fails and the wrapper rolls
            ' back.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_listin_rows", Filtri, True) <= 0 Then Throw New Exception("er_EliminaRiga")

            'Elimina il commento se c'è
            Filtri = New Specialized.StringCollection
            Filtri.Add("DITTA='" & Login.Azienda & "'")
            Filtri.Add("CHIAVERIGA='" & ChiaveRiga & "'")
            ' A False result from EliminaCommento aborts the deletion, undoing the row deletion
            ' through the wrapper's rollback.
            If FC.EliminaCommento(DBdata, DBdataTran, "dt_listin_rows_note", Filtri) = False Then Throw New Exception("er_EliminaCommento")

            'Elimina le provvigioni alternative se ci sono
            Dim Provvigioni As ArrayList = RecuperaProvvigioniAlternative(DBdata, DBdataTran, ChiaveRiga)
            ' Each alternative commission of the row is deleted separately by its own key. The
            ' first failure aborts the loop.
            For Each dt As Object In Provvigioni
                Dim Provvigione As ProvvigioneRiga
                ' A Nothing entry is replaced by a new ProvvigioneRiga, whose key is still passed
                ' to EliminaProvvigioneRiga.
                If dt Is Nothing Then Provvigione = New ProvvigioneRiga Else Provvigione = DirectCast(dt, ProvvigioneRiga)
                If EliminaProvvigioneRiga(DBdata, DBdataTran, Provvigione.Chiave) = False Then Throw New Exception("er_EliminaProvvigioneRiga")
            Next

            If RiallineaProdDaGriglia Then
                ' Uses the product read before deletion, because the rows no longer exist at this
                ' point.
                If RiallineaListiniProdDaGriglia(DBdata, DBdataTran, Scaglione.Prodotto) = False Then Throw New Exception("er_RiallineaLisitniProdDaGriglia")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Opens its own connection and delegates with no transaction. On any failure it logs and
    ''' returns Nothing instead of an empty list, so callers must handle Nothing separately.
    ''' </summary>
    Public Function RecuperaRighe(ByVal ChiaveListino As Integer, _
                           ByVal RecuperaScontiCategorieProdotti As Boolean, _
                           ByVal FiltraProdotto As String) As ArrayList

        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ris As ArrayList = RecuperaRighe(DBData, Nothing, ChiaveListino, RecuperaScontiCategorieProdotti, FiltraProdotto)
            DBData.Close()

            Return ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

End Class
