' Reads, inserts and updates the quality-control parameters of a product in an_prod_coqu, stages
' imported rows in tm_prod_coqu, empties that staging table, and maps a reader row into a
' COQU_LivelFor structure. Each write comes as a pair of overloads. The outer one opens a
' connection from Login.DBAziendaString and begins a transaction. It then calls the overload that
' takes a connection and transaction, commits if that returns True and rolls back otherwise. The
' inner overloads build their SQL by string concatenation and run it on the caller's connection,
' so several of them can share one transaction. Failures are logged and reported as False or
' Nothing rather than raised to the caller.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniProdotti

    ''' <summary>
    ''' Works on the caller's connection and transaction. Each row found is handed to
    ''' RiempiStrutturaParametriControlloQualita, and each result overwrites the previous one, so
    ''' the structure built from the last enumerated row is returned. The query has no ORDER BY, so
    ''' which matching row comes last is left to the database. Nothing is returned both when no row
    ''' matches and when an error occurs, so callers cannot tell the two apart.
    ''' </summary>
    Overloads Function RecuperaParametriControlloQualitaDaCodiceProdotto(ByRef DBdata As Data.Odbc.OdbcConnection, ByRef DBdataTran As Data.Odbc.OdbcTransaction, ByVal CodiceProdotto As String) As FunzioniProdotti.ParametriControlloQualita
        ' funzione che riempie la struttura dei parametri di controllo qualita' del prodotto

        Dim MiaEnumeratore As IEnumerator(Of DataRow)
        ' Starts as an empty string so the Catch block can log it even when the failure happens
        ' before the query text is built.
        Dim MioStrSql As String = ""

        Try

            'Stringa di interrogazione sql su odbc 
            MioStrSql = "SELECT * FROM an_prod_coqu"
            ' Shared rows (null or empty DITTA) and rows of the current company both match, so one
            ' product can yield two rows here. The product code goes through ValidateString with
            ' StrictWithSingleQuote before it is quoted, and concatenating with "" turns a Nothing
            ' code into an empty one. Login.Azienda is inserted without that step.
            MioStrSql = MioStrSql + " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND " & _
                        "CODICEPRODOTTO='" & Utility.ValidateString(CodiceProdotto & "", MatchType.StrictWithSingleQuote) & "'"

            ' A Nothing enumerator is turned into an exception that carries the SQL text, so it
            ' follows the same logging path as any other failure.
            MiaEnumeratore = Utility.GetIEnumerator(DBdata, DBdataTran, MioStrSql)
            If MiaEnumeratore Is Nothing Then Throw New Exception("er_GetIEnumerator_" & MioStrSql)

            ' Stays Nothing when the loop below finds no row.
            Dim MiaStrutturaRisultante As FunzioniProdotti.ParametriControlloQualita = Nothing

            ' scorre quelle presenti
            Do While MiaEnumeratore.MoveNext

                ' alimento una struttura con i parametri di controllo qualita'
                MiaStrutturaRisultante = RiempiStrutturaParametriControlloQualita(MiaEnumeratore)
            Loop

            ' Example: if the query returns a shared row first and then the company row, the
            ' structure for the company row is returned; with the opposite order the shared row
            ' wins.
            Return MiaStrutturaRisultante

        Catch ex As Exception
            ' The exception is logged with the user, the tab application and the product code. The
            ' SQL text is then logged separately at Error level, so the failing query can be
            ' reproduced.
            Utility.LogRecord(ex, Login.Utente & " " & Login.ApplicazioneDelTab & "CodProd_" & CodiceProdotto)
            Utility.LogRecord("er_StrSql", MioStrSql, TelnoVan.TelnoVan.LogLevel.Error, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Convenience entry point that owns its own connection and transaction and passes every
    ''' argument unchanged to the overload below. It returns True only after the commit succeeds, so
    ''' a False result means nothing was written.
    ''' </summary>
    Function InserisciParametriControlloQualita(ByVal CodiceProdotto As String,
                                                ByVal GestisciTracciabilita As Boolean,
                                                ByVal controlloIngresso As Boolean,
                                                ByVal ControlloQualitaAcquisti As FunzioniControlloQualita.PianoIspezione,
                                                ByVal ControlloQualitaContoLavoro As FunzioniControlloQualita.PianoIspezione,
                                                ByVal ControlloQualitaProduzione As FunzioniControlloQualita.PianoIspezione,
                                                ByVal ControlloQualitaInProduzione As FunzioniControlloQualita.PianoIspezione,
                                                ByVal UtilizzaDitta As Boolean,
                                                ByVal creaLottoConOrdAcq As Boolean,
                                                ByVal creaLottoConOrdTer As Boolean,
                                                ByVal creaLottoConOrdPro As Boolean,
                                                ByVal fasiSoggACoInProd As String,
                                                ByVal CoAcquisti_Liv As String, ByVal CoAcquisti_AQL As Decimal,
                                                ByVal CoProduzione_Liv As String, ByVal CoProduzione_AQL As Decimal,
                                                ByVal CoTerzisti_Liv As String, ByVal CoTerzisti_AQL As Decimal,
                                                ByVal CoFasiProduz_Liv As String, ByVal CoFasiProduz_AQL As Decimal) As Boolean
        ' -----------------------------------------------
        ' inserisce i parametri di controllo qualita' di un prodotto
        ' -----------------------------------------------
        ' parametro obbligatorio
        ' CodiceProdotto: codice articolo
        ' --------------------------------------------

        Dim MyConnection As New Data.Odbc.OdbcConnection
        ' Starts as Nothing so the Catch block can tell whether BeginTransaction was ever reached
        ' (for example when Open fails) before it tries a rollback.
        Dim MyTran As Data.Odbc.OdbcTransaction = Nothing

        Try

            MyConnection.ConnectionString = Login.DBAziendaString
            MyConnection.Open()
            MyTran = MyConnection.BeginTransaction()

            ' The inner overload reports failure by returning False rather than throwing. Raising
            ' an exception here sends control into the Catch block, which rolls back the key
            ' lookup and any partial work.
            If Not InserisciParametriControlloQualita(MyConnection, MyTran, CodiceProdotto, GestisciTracciabilita,
                                                      controlloIngresso,
                                                      ControlloQualitaAcquisti, ControlloQualitaContoLavoro,
                                                      ControlloQualitaProduzione, ControlloQualitaInProduzione,
                                                      UtilizzaDitta, creaLottoConOrdAcq, creaLottoConOrdTer,
                                                      creaLottoConOrdPro, fasiSoggACoInProd,
                                                      CoAcquisti_Liv, CoAcquisti_AQL, CoProduzione_Liv, CoProduzione_AQL,
                                                      CoTerzisti_Liv, CoTerzisti_AQL, CoFasiProduz_Liv, CoFasiProduz_AQL) Then Throw New Exception("er_InserisciParametriControlloQualita")

            ' The commit is the step that makes the new row visible. An error here also lands in
            ' the Catch block.
            MyTran.Commit()
            MyConnection.Close()

            Return True

        Catch ex As Exception
            ' Rollback is attempted only when a transaction was actually started.
            If Not MyTran Is Nothing Then MyTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Covers the paths where an exception left the connection open. On success it was
            ' already closed above, and the state check skips it.
            If MyConnection.State <> ConnectionState.Closed Then MyConnection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Computes the next CHIAVE and then inserts exactly one row, both on the given connection.
    ''' DBdataTran may be Nothing, in which case both commands run without a transaction. Returns
    ''' True only when the insert affects one row. On any error it logs and returns False without
    ''' rolling back, leaving that to whoever owns the transaction.
    ''' </summary>
    Function InserisciParametriControlloQualita(ByRef DBdata As Data.Odbc.OdbcConnection, ByRef DBdataTran As Data.Odbc.OdbcTransaction,
                                                ByVal CodiceProdotto As String, ByVal GestisciTracciabilita As Boolean,
                                                ByVal controllaIngresso As Boolean,
                                                ByVal ControlloQualitaAcquisti As FunzioniControlloQualita.PianoIspezione,
                                                ByVal ControlloQualitaContoLavoro As FunzioniControlloQualita.PianoIspezione,
                                                ByVal ControlloQualitaProduzione As FunzioniControlloQualita.PianoIspezione,
                                                ByVal ControlloQualitaInProduzione As FunzioniControlloQualita.PianoIspezione,
                                                ByVal UtilizzaDitta As Boolean, ByVal creaLottoConOrdAcq As Boolean,
                                                ByVal creaLottoConOrdTer As Boolean, ByVal creaLottoConOrdPro As Boolean,
                                                ByVal fasiSoggACoInProd As String, ByVal CoAcquisti_Liv As String,
                                                ByVal CoAcquisti_AQL As Decimal, ByVal CoProduzione_Liv As String,
                                                ByVal CoProduzione_AQL As Decimal, ByVal CoTerzisti_Liv As String,
                                                ByVal CoTerzisti_AQL As Decimal, ByVal CoFasiProduz_Liv As String,
                                                ByVal CoFasiProduz_AQL As Decimal) As Boolean

        ' funzione che inserisce i parametri di controllo qualita' di un prodotto
        Try
            ' Stays 0 only if the scalar comes back empty. COALESCE already makes an empty table
            ' yield 1. Example: an empty table gives 1; a table whose highest CHIAVE is 41 gives
            ' 42.
            Dim MioMax As Integer = 0
            Dim MySql As String = "SELECT COALESCE(MAX(CHIAVE)+1,1) FROM an_prod_coqu  "

            Dim CMD As Data.Odbc.OdbcCommand
            ' The transaction is attached only when one was supplied; the same choice is repeated
            ' for the insert command further down.
            If DBdataTran Is Nothing Then
                CMD = New Data.Odbc.OdbcCommand(MySql, DBdata)
            Else
                CMD = New Data.Odbc.OdbcCommand(MySql, DBdata, DBdataTran)
            End If

            ' Concatenating with "" turns a Nothing result into an empty string. Integer.Parse
            ' throws on text that is not an integer, and that lands in the Catch block, which
            ' returns False.
            Dim MyReturn As String = CMD.ExecuteScalar & ""
            If MyReturn <> "" Then
                MioMax = Integer.Parse(MyReturn)
            End If

            ' The column list and the VALUES built below must stay in the same order and have the
            ' same count. INUSE is set to 0, USERINUSE and PRGINUSE are left empty, PWDATA takes
            ' the database's current timestamp, and PWUTENTE and PWPROGRAMMA come from Login.
            MySql = "INSERT INTO an_prod_coqu (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            MySql = MySql & "CHIAVE,CODICEPRODOTTO,GESTISCITRACCIABILITA,CONTROLLAINGRESSO,CONTROLLOQUALITAACQUISTI,CONTROLLOQUALITACONTOLAVORO,CONTROLLOQUALITAPRODUZIONE,CONTROLLOQUALITAINPRODUZIONE,"
            MySql = MySql & "CREALOTTOCONORDACQ,CREALOTTOCONORDTER,CREALOTTOCONORDPRO,FASISOGGACOINPROD,"
            MySql = MySql & "COACQLIV,COACQAQL,COPRZLIV,COPRZAQL,COTERLIV,COTERAQL,COFPZLIV,COFPZAQL)"
            MySql = MySql & " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"

            ' UtilizzaDitta decides whether the row belongs to the current company or is shared
            ' with an empty DITTA. The filter in RecuperaParametriControlloQualitaDaCodiceProdotto
            ' finds the row either way.
            If UtilizzaDitta = True Then
                MySql = MySql & "'" & Login.Azienda & "',"
            Else
                MySql = MySql & "'',"
            End If

            'stato
            MySql = MySql & "'',"

            'chiave
            MySql = MySql & MioMax & ","

            'prodotto e parametri
            MySql = MySql & "'" & Utility.ValidateString(CodiceProdotto & "", MatchType.StrictWithSingleQuote) & "',"
            ' Booleans are stored as integers via Convert_BooleanToInt, and the four
            ' PianoIspezione values as their integer value via CInt. They appear in the column
            ' order Acquisti, ContoLavoro, Produzione, InProduzione.
            MySql = MySql & Utility.Convert_BooleanToInt(GestisciTracciabilita) & ","
            MySql = MySql & Utility.Convert_BooleanToInt(controllaIngresso) & ","
            MySql = MySql & CInt(ControlloQualitaAcquisti) & ","
            MySql = MySql & CInt(ControlloQualitaContoLavoro) & ","
            MySql = MySql & CInt(ControlloQualitaProduzione) & ","
            MySql = MySql & CInt(ControlloQualitaInProduzione) & ","
            MySql = MySql & Utility.Convert_BooleanToInt(creaLottoConOrdAcq) & ","
            MySql = MySql & Utility.Convert_BooleanToInt(creaLottoConOrdTer) & ","
            MySql = MySql & Utility.Convert_BooleanToInt(creaLottoConOrdPro) & ","
            ' Free-text values are wrapped in single quotes with any embedded quote doubled.
            ' Appending "" first turns Nothing into an empty string, so the column gets '' instead
            ' of an error.
            MySql = MySql & "'" & (fasiSoggACoInProd & "").Replace("'", "''") & "',"
            MySql = MySql & "'" & (CoAcquisti_Liv & "").Replace("'", "''") & "',"
            ' Each AQL is rounded to 6 decimals and any comma is replaced with a dot, so the
            ' literal is read as a number whatever the current culture's decimal separator.
            ' Example: under an Italian culture 1.2345678 becomes "1,234568" from ToString and is
            ' written as 1.234568.
            MySql = MySql & Math.Round(CoAcquisti_AQL, 6).ToString.Replace(",", ".") & ","
            MySql = MySql & "'" & (CoProduzione_Liv & "").Replace("'", "''") & "',"
            MySql = MySql & Math.Round(CoProduzione_AQL, 6).ToString.Replace(",", ".") & ","
            MySql = MySql & "'" & (CoTerzisti_Liv & "").Replace("'", "''") & "',"
            MySql = MySql & Math.Round(CoTerzisti_AQL, 6).ToString.Replace(",", ".") & ","
            MySql = MySql & "'" & (CoFasiProduz_Liv & "").Replace("'", "''") & "',"
            ' The last value closes the VALUES list, so it ends with ")" instead of a comma.
            MySql = MySql & Math.Round(CoFasiProduz_AQL, 6).ToString.Replace(",", ".") & ")"

            If DBdataTran Is Nothing Then
                CMD = New Data.Odbc.OdbcCommand(MySql, DBdata)
            Else
                CMD = New Data.Odbc.OdbcCommand(MySql, DBdata, DBdataTran)
            End If

            ' Exactly one affected row is required; any other count is turned into an exception
            ' and reported as False.
            If (CMD.ExecuteNonQuery <> 1) Then
                Throw New Exception("er_insert_an_prod_coqu")
            End If

            Return True

        Catch ex As Exception
            ' The exception is only logged here, and no rollback is attempted. The outer overload,
            ' or any other owner of the transaction, must react to the False result.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Owns its connection and transaction like the insert wrapper. The row is chosen by Chiave,
    ''' not by product code, and there is no UtilizzaDitta argument, so DITTA and CODICEPRODOTTO
    ''' keep their stored values.
    ''' </summary>
    Function ModificaControlloQualita(ByVal Chiave As Integer, ByVal GestisciTracciabilita As Boolean, ByVal controllaIngresso As Boolean, ByVal ControlloQualitaAcquisti As FunzioniControlloQualita.PianoIspezione, ByVal ControlloQualitaContoLavoro As FunzioniControlloQualita.PianoIspezione, ByVal ControlloQualitaProduzione As FunzioniControlloQualita.PianoIspezione, ByVal ControlloQualitaInProduzione As FunzioniControlloQualita.PianoIspezione, ByVal creaLottoConOrdAcq As Boolean, ByVal creaLottoConOrdTer As Boolean, ByVal creaLottoConOrdPro As Boolean, ByVal fasiSoggACoInProd As String, ByVal CoAcquisti_Liv As String, ByVal CoAcquisti_AQL As Decimal, ByVal CoProduzione_Liv As String, ByVal CoProduzione_AQL As Decimal, ByVal CoTerzisti_Liv As String, ByVal CoTerzisti_AQL As Decimal, ByVal CoFasiProduz_Liv As String, ByVal CoFasiProduz_AQL As Decimal) As Boolean
        ' -----------------------------------------------
        ' modifica i parametri di controllo qualita' di un prodotto
        ' -----------------------------------------------
        ' parametro obbligatorio
        ' chiave del record
        ' ----------------------------------------------

        Dim MyConnection As New Data.Odbc.OdbcConnection
        Dim MyTran As Data.Odbc.OdbcTransaction = Nothing

        Try

            MyConnection.ConnectionString = Login.DBAziendaString
            MyConnection.Open()
            MyTran = MyConnection.BeginTransaction()


            ' A False from the inner overload becomes an exception, so the Catch block rolls the
            ' transaction back.
            If Not ModificaControlloQualita(MyConnection, MyTran, Chiave, GestisciTracciabilita, controllaIngresso, ControlloQualitaAcquisti, ControlloQualitaContoLavoro, ControlloQualitaProduzione, ControlloQualitaInProduzione, creaLottoConOrdAcq, creaLottoConOrdTer, creaLottoConOrdPro, fasiSoggACoInProd, CoAcquisti_Liv, CoAcquisti_AQL, CoProduzione_Liv, CoProduzione_AQL, CoTerzisti_Liv, CoTerzisti_AQL, CoFasiProduz_Liv, CoFasiProduz_AQL) Then Throw New Exception("er_ModificaControlloQualita")

            MyTran.Commit()
            MyConnection.Close()

            Return True

        Catch ex As Exception
            ' Rollback runs only when BeginTransaction was reached.
            If Not MyTran Is Nothing Then MyTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If MyConnection.State <> ConnectionState.Closed Then MyConnection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Rewrites every quality-control field of the row whose CHIAVE equals Chiave in a single
    ''' UPDATE. Unlike the insert overloads, this one always passes DBdataTran to the command
    ''' constructor, with no branch on Nothing. Returns True only when exactly one row changes.
    ''' </summary>
    Function ModificaControlloQualita(ByRef DBdata As Data.Odbc.OdbcConnection, ByRef DBdataTran As Data.Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal GestisciTracciabilita As Boolean, ByVal controllaIngresso As Boolean, ByVal ControlloQualitaAcquisti As FunzioniControlloQualita.PianoIspezione, ByVal ControlloQualitaContoLavoro As FunzioniControlloQualita.PianoIspezione, ByVal ControlloQualitaProduzione As FunzioniControlloQualita.PianoIspezione, ByVal ControlloQualitaInProduzione As FunzioniControlloQualita.PianoIspezione, ByVal creaLottoConOrdAcq As Boolean, ByVal creaLottoConOrdTer As Boolean, ByVal creaLottoConOrdPro As Boolean, ByVal fasiSoggACoInProd As String, ByVal CoAcquisti_Liv As String, ByVal CoAcquisti_AQL As Decimal, ByVal CoProduzione_Liv As String, ByVal CoProduzione_AQL As Decimal, ByVal CoTerzisti_Liv As String, ByVal CoTerzisti_AQL As Decimal, ByVal CoFasiProduz_Liv As String, ByVal CoFasiProduz_AQL As Decimal) As Boolean
        ' funzione che modifica i parametri di controllo qualita' di un prodotto

        Try

            Dim MySql As String = "UPDATE an_prod_coqu"
            ' Only PWUTENTE and PWDATA are refreshed among the audit columns. PWPROGRAMMA and the
            ' INUSE fields keep the values written at insert time.
            MySql = MySql & " SET PWUTENTE='" & Login.Utente & "',"

            MySql = MySql & " PWDATA=CURRENT_TIMESTAMP,"

            MySql = MySql & " GESTISCITRACCIABILITA=" & Utility.Convert_BooleanToInt(GestisciTracciabilita) & ","
            MySql = MySql & " CONTROLLAINGRESSO=" & Utility.Convert_BooleanToInt(controllaIngresso) & ","
            MySql = MySql & " CONTROLLOQUALITAACQUISTI=" & CInt(ControlloQualitaAcquisti) & ","
            MySql = MySql & " CONTROLLOQUALITACONTOLAVORO=" & CInt(ControlloQualitaContoLavoro) & ","
            ' The SET assignments are matched by column name, so listing InProduzione before
            ' Produzione has no effect on the result.
            MySql = MySql & " CONTROLLOQUALITAINPRODUZIONE=" & CInt(ControlloQualitaInProduzione) & ","
            MySql = MySql & " CONTROLLOQUALITAPRODUZIONE=" & CInt(ControlloQualitaProduzione) & ","
            MySql = MySql & " CREALOTTOCONORDACQ=" & Utility.Convert_BooleanToInt(creaLottoConOrdAcq) & ","
            MySql = MySql & " CREALOTTOCONORDTER=" & Utility.Convert_BooleanToInt(creaLottoConOrdTer) & ","
            MySql = MySql & " CREALOTTOCONORDPRO=" & Utility.Convert_BooleanToInt(creaLottoConOrdPro) & ","
            ' This column goes through ValidateString with StrictWithSingleQuote here, while the
            ' insert overloads only double its quotes. The same input can therefore be stored
            ' differently by insert and update.
            MySql = MySql & " FASISOGGACOINPROD='" & Utility.ValidateString(fasiSoggACoInProd & "", MatchType.StrictWithSingleQuote) & "',"
            MySql = MySql & " COACQLIV='" & (CoAcquisti_Liv & "").Replace("'", "''") & "',"
            ' Same 6-decimal rounding and comma-to-dot conversion as in the inserts, so the
            ' numeric literal does not depend on culture.
            MySql = MySql & " COACQAQL=" & Math.Round(CoAcquisti_AQL, 6).ToString.Replace(",", ".") & ","
            MySql = MySql & " COPRZLIV='" & (CoProduzione_Liv & "").Replace("'", "''") & "',"
            MySql = MySql & " COPRZAQL=" & Math.Round(CoProduzione_AQL, 6).ToString.Replace(",", ".") & ","
            MySql = MySql & " COTERLIV='" & (CoTerzisti_Liv & "").Replace("'", "''") & "',"
            MySql = MySql & " COTERAQL=" & Math.Round(CoTerzisti_AQL, 6).ToString.Replace(",", ".") & ","
            MySql = MySql & " COFPZLIV='" & (CoFasiProduz_Liv & "").Replace("'", "''") & "',"
            ' The last assignment has no trailing comma because the WHERE clause follows directly.
            MySql = MySql & " COFPZAQL=" & Math.Round(CoFasiProduz_AQL, 6).ToString.Replace(",", ".")

            ' Chiave is an Integer, so it is appended without quotes.
            MySql = MySql & " WHERE CHIAVE=" & Chiave

            Dim CMD As New Data.Odbc.OdbcCommand(MySql, DBdata, DBdataTran)

            ' A Chiave that matches no row affects 0 rows and is reported as a failure, just like
            ' a count above 1. The outer wrapper then rolls back.
            If (CMD.ExecuteNonQuery <> 1) Then
                Throw New Exception("er_update_an_prod_coqu")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same wrapper pattern as InserisciParametriControlloQualita, with two extra values: NrRiga,
    ''' the source file line number, and Esito, the text outcome for that line. Both are passed to
    ''' the staging overload below.
    ''' </summary>
    Function InserisciTM_ParametriControlloQualita(ByVal CodiceProdotto As String,
                                                ByVal GestisciTracciabilita As Boolean,
                                                ByVal controlloIngresso As Boolean,
                                                ByVal ControlloQualitaAcquisti As FunzioniControlloQualita.PianoIspezione,
                                                ByVal ControlloQualitaContoLavoro As FunzioniControlloQualita.PianoIspezione,
                                                   ByVal ControlloQualitaProduzione As FunzioniControlloQualita.PianoIspezione,
                                                   ByVal ControlloQualitaInProduzione As FunzioniControlloQualita.PianoIspezione,
                                                   ByVal UtilizzaDitta As Boolean,
                                                   ByVal creaLottoConOrdAcq As Boolean,
                                                   ByVal creaLottoConOrdTer As Boolean,
                                                   ByVal creaLottoConOrdPro As Boolean,
                                                   ByVal fasiSoggACoInProd As String,
                                                   ByVal CoAcquisti_Liv As String, ByVal CoAcquisti_AQL As Decimal,
                                                   ByVal CoProduzione_Liv As String, ByVal CoProduzione_AQL As Decimal,
                                                   ByVal CoTerzisti_Liv As String, ByVal CoTerzisti_AQL As Decimal,
                                                ByVal CoFasiProduz_Liv As String, ByVal CoFasiProduz_AQL As Decimal,
                                                   ByVal NrRiga As Integer, ByVal Esito As String) As Boolean
        ' -----------------------------------------------
        ' inserisce una riga nella tabella temporanea dei parametri di controllo qualita'
        ' -----------------------------------------------
        ' parametro obbligatorio
        ' ditta
        ' CodiceProdotto: codice articolo
        ' --------------------------------------------------------------------

        Dim MyConnection As New Data.Odbc.OdbcConnection
        Dim MyTran As Data.Odbc.OdbcTransaction = Nothing

        Try

            MyConnection.ConnectionString = Login.DBAziendaString
            MyConnection.Open()
            MyTran = MyConnection.BeginTransaction()

            ' A False from the staging insert becomes an exception, so the Catch block rolls back.
            If Not InserisciTM_ParametriControlloQualita(MyConnection, MyTran, CodiceProdotto, GestisciTracciabilita,
                                                         controlloIngresso,
                                                         ControlloQualitaAcquisti, ControlloQualitaContoLavoro,
                                                         ControlloQualitaProduzione, ControlloQualitaInProduzione,
                                                         UtilizzaDitta, creaLottoConOrdAcq, creaLottoConOrdTer, creaLottoConOrdPro,
                                              fasiSoggACoInProd, CoAcquisti_Liv, CoAcquisti_AQL, CoProduzione_Liv, CoProduzione_AQL, CoTerzisti_Liv,
                                              CoTerzisti_AQL, CoFasiProduz_Liv, CoFasiProduz_AQL, NrRiga, Esito) Then Throw New Exception("er_InserisciTM_ParametriControlloQualita")

            MyTran.Commit()
            MyConnection.Close()

            Return True

        Catch ex As Exception
            If Not MyTran Is Nothing Then MyTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If MyConnection.State <> ConnectionState.Closed Then MyConnection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Mirrors the an_prod_coqu insert but writes to tm_prod_coqu, adding RIGAFILE and ESITO as the
    ''' last two columns. Its CHIAVE sequence comes from the staging table only, so it is unrelated
    ''' to the keys in an_prod_coqu. Errors are logged and returned as False, and rollback is left
    ''' to the transaction owner.
    ''' </summary>
    Function InserisciTM_ParametriControlloQualita(ByRef DBdata As Data.Odbc.OdbcConnection, ByRef DBdataTran As Data.Odbc.OdbcTransaction,
                                                ByVal CodiceProdotto As String, ByVal GestisciTracciabilita As Boolean,
                                                ByVal controllaIngresso As Boolean,
                                                ByVal ControlloQualitaAcquisti As FunzioniControlloQualita.PianoIspezione,
                                                ByVal ControlloQualitaContoLavoro As FunzioniControlloQualita.PianoIspezione,
                                                   ByVal ControlloQualitaProduzione As FunzioniControlloQualita.PianoIspezione,
                                                   ByVal ControlloQualitaInProduzione As FunzioniControlloQualita.PianoIspezione,
                                                   ByVal UtilizzaDitta As Boolean,
                                                   ByVal creaLottoConOrdAcq As Boolean,
                                                   ByVal creaLottoConOrdTer As Boolean,
                                                   ByVal creaLottoConOrdPro As Boolean,
                                                   ByVal fasiSoggACoInProd As String,
                                                   ByVal CoAcquisti_Liv As String, ByVal CoAcquisti_AQL As Decimal,
                                                   ByVal CoProduzione_Liv As String, ByVal CoProduzione_AQL As Decimal,
                                                   ByVal CoTerzisti_Liv As String, ByVal CoTerzisti_AQL As Decimal,
                                                ByVal CoFasiProduz_Liv As String, ByVal CoFasiProduz_AQL As Decimal,
                                                ByVal NrRiga As Integer, ByVal Esito As String) As Boolean

        ' funzione che inserisce una riga nella tabella temporanea dei parametri di controllo qualita'
        Try
            Dim MioMax As Integer = 0
            ' Example: with the staging table empty the first staged row gets CHIAVE 1, even if
            ' an_prod_coqu already holds keys up to 500.
            Dim MySql As String = "SELECT COALESCE(MAX(CHIAVE)+1,1) FROM tm_prod_coqu  "

            Dim CMD As Data.Odbc.OdbcCommand
            If DBdataTran Is Nothing Then
                CMD = New Data.Odbc.OdbcCommand(MySql, DBdata)
            Else
                CMD = New Data.Odbc.OdbcCommand(MySql, DBdata, DBdataTran)
            End If

            Dim MyReturn As String = CMD.ExecuteScalar & ""
            If MyReturn <> "" Then
                MioMax = Integer.Parse(MyReturn)
            End If

            MySql = "INSERT INTO tm_prod_coqu (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            MySql = MySql & "CHIAVE,CODICEPRODOTTO,GESTISCITRACCIABILITA,CONTROLLAINGRESSO,CONTROLLOQUALITAACQUISTI,CONTROLLOQUALITACONTOLAVORO,CONTROLLOQUALITAPRODUZIONE,CONTROLLOQUALITAINPRODUZIONE,"

            MySql = MySql & "CREALOTTOCONORDACQ,CREALOTTOCONORDTER,CREALOTTOCONORDPRO,FASISOGGACOINPROD,"
            ' RIGAFILE and ESITO close the column list, so their values must be the last two
            ' appended below.
            MySql = MySql & "COACQLIV,COACQAQL,COPRZLIV,COPRZAQL,COTERLIV,COTERAQL,COFPZLIV,COFPZAQL,RIGAFILE,ESITO)"

            MySql = MySql & " VALUES(0,'','',"
            MySql = MySql & "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"

            If UtilizzaDitta = True Then
                MySql = MySql & "'" & Login.Azienda & "',"
            Else
                MySql = MySql & "'',"
            End If

            ' STATO is always written as an empty string.
            MySql = MySql & "'',"

            'chiave
            MySql = MySql & MioMax & ","

            'prodotto e parametri
            MySql = MySql & "'" & Utility.ValidateString(CodiceProdotto & "", MatchType.StrictWithSingleQuote) & "',"
            MySql = MySql & Utility.Convert_BooleanToInt(GestisciTracciabilita) & ","
            MySql = MySql & Utility.Convert_BooleanToInt(controllaIngresso) & ","
            MySql = MySql & CInt(ControlloQualitaAcquisti) & ","
            MySql = MySql & CInt(ControlloQualitaContoLavoro) & ","
            MySql = MySql & CInt(ControlloQualitaProduzione) & ","
            MySql = MySql & CInt(ControlloQualitaInProduzione) & ","
            MySql = MySql & Utility.Convert_BooleanToInt(creaLottoConOrdAcq) & ","
            MySql = MySql & Utility.Convert_BooleanToInt(creaLottoConOrdTer) & ","
            MySql = MySql & Utility.Convert_BooleanToInt(creaLottoConOrdPro) & ","
            MySql = MySql & "'" & (fasiSoggACoInProd & "").Replace("'", "''") & "',"
            MySql = MySql & "'" & (CoAcquisti_Liv & "").Replace("'", "''") & "',"
            MySql = MySql & Math.Round(CoAcquisti_AQL, 6).ToString.Replace(",", ".") & ","
            MySql = MySql & "'" & (CoProduzione_Liv & "").Replace("'", "''") & "',"
            MySql = MySql & Math.Round(CoProduzione_AQL, 6).ToString.Replace(",", ".") & ","
            MySql = MySql & "'" & (CoTerzisti_Liv & "").Replace("'", "''") & "',"
            MySql = MySql & Math.Round(CoTerzisti_AQL, 6).ToString.Replace(",", ".") & ","
            MySql = MySql & "'" & (CoFasiProduz_Liv & "").Replace("'", "''") & "',"
            ' This AQL ends with a comma, unlike in the an_prod_coqu insert, because the row
            ' number and outcome still follow.
            MySql = MySql & Math.Round(CoFasiProduz_AQL, 6).ToString.Replace(",", ".") & ","

            'riga file Importa
            MySql = MySql & NrRiga & ","

            'risultato import riga File
            MySql = MySql & "'" & Utility.ValidateString(Esito & "", MatchType.StrictWithSingleQuote) & "')"

            ' Same choice as for the key query: the transaction is attached only when one was
            ' supplied.
            If DBdataTran Is Nothing Then CMD = New Data.Odbc.OdbcCommand(MySql, DBdata) Else CMD = New Data.Odbc.OdbcCommand(MySql, DBdata, DBdataTran)
            ' Exactly one staged row must be written; any other count is reported as False.
            If (CMD.ExecuteNonQuery <> 1) Then Throw New Exception("er_insert_tm_prod_coqu")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Wrapper that empties tm_prod_coqu inside its own transaction, so a failed delete leaves the
    ''' staging rows as they were.
    ''' </summary>
    Function EliminaRigheTempCoquProd() As Boolean

        ' funzione di riepilogo che svuota la tabella temporanea dei parametri di controllo qualita'
        Dim MyConnection As New Data.Odbc.OdbcConnection
        Dim MyTran As Data.Odbc.OdbcTransaction = Nothing

        Try

            'apro la connessione
            MyConnection.ConnectionString = Login.DBAziendaString
            MyConnection.Open()

            'apro la transazione
            MyTran = MyConnection.BeginTransaction()

            ' eliminazione delle righe temporanee
            If Not EliminaRigheTempCoquProd(MyConnection, MyTran) Then Throw New Exception("er_EliminaRigheTempCoquProd")

            MyTran.Commit()
            MyConnection.Close()
            Return True

        Catch ex As Exception
            ' Here the error is logged before the rollback, and it is logged again by the inner
            ' overload when that overload itself failed.
            Utility.LogRecord(ex, Login.Utente)
            If Not MyTran Is Nothing Then MyTran.Rollback()
            Return False
        Finally
            If MyConnection.State <> ConnectionState.Closed Then MyConnection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Checks Login.validLicense first, and without it fails before any delete is issued. The
    ''' delete goes through Utility.DeleteRecord on the caller's connection and transaction. Only a
    ''' negative result counts as failure, so a return of zero or more is accepted as success.
    ''' </summary>
    Function EliminaRigheTempCoquProd(ByRef DBData As Data.Odbc.OdbcConnection, ByRef DBDataTran As Data.Odbc.OdbcTransaction) As Boolean
        Try

            ' se licenza non valida, esce subito
            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            ' The table name is passed as a literal and the fourth argument is Nothing. The result
            ' is compared only against zero.
            If Utility.DeleteRecord(DBData, DBDataTran, "tm_prod_coqu", Nothing, True) < 0 Then Throw New Exception("er_EliminaRigheTempCoquProd")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a COQU_LivelFor from the current row of DBRead, so the caller must have positioned
    ''' the reader on a row first. Text columns use CStr, numbers use CInt and CDec, and the plan
    ''' columns are cast to PianoIspezione. The two control dates are read as integers. A DBNull in
    ''' any of these columns makes its conversion throw, and the function then logs and returns
    ''' Nothing.
    ''' </summary>
    Private Function RiempiStrutturaCOQU_LivelFor(ByRef DBRead As IDataReader) As FunzioniProdotti.COQU_LivelFor
        ' funzione che riempie la struttura dei livelli di controllo qualita' per fornitore leggendo DBRead

        Try

            ' The object initializer builds the whole structure in one expression, so a failed
            ' conversion on any column discards it entirely; no partly filled structure is ever
            ' returned.
            Return New FunzioniProdotti.COQU_LivelFor With {
                .Ditta = CStr(DBRead("DITTA")),
                .Stato = CStr(DBRead("STATO")),
                .Chiave = CInt(DBRead("CHIAVE")),
                .CodiceProdotto = CStr(DBRead("CODICEPRODOTTO")),
                .Fornitore = CStr(DBRead("FORNITORE")),
                .CoAcquisti_Liv = CStr(DBRead("COACQLIV")),
                .CoAcquisti_AQL = CDec(DBRead("COACQAQL")),
                .CoAcquisti_Pia = CType(DBRead("COACQPIA"), FunzioniControlloQualita.PianoIspezione),
                .CoTerzisti_Liv = CStr(DBRead("COTERLIV")),
                .CoTerzisti_AQL = CDec(DBRead("COTERAQL")),
                .CoTerzisti_Pia = CType(DBRead("COTERPIA"), FunzioniControlloQualita.PianoIspezione),
                .PianoMinAcquisti = CType(DBRead("PIAMINACQ"), FunzioniControlloQualita.PianoIspezione),
                .PianoMinTerzista = CType(DBRead("PIAMINTER"), FunzioniControlloQualita.PianoIspezione),
                .DataInizioControlli = CInt(DBRead("DATAINIZIOCONTROLLO")),
                .DataUltimoControllo = CInt(DBRead("DATAULTIMOCONTROLLO")),
                .NumeroControlliTer = CInt(DBRead("NUMEROCONTROLLITER")),
                .NumeroControlliAcq = CInt(DBRead("NUMEROCONTROLLIACQ"))
            }

        Catch ex As Exception
            ' Callers receive Nothing and must check for it before using any field.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

End Class
