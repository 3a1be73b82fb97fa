' Manages suggested warehouse location rules stored in dt_maga_ubi_sugg: finding the most specific
' active rule for a product, checking that a rule's key columns are unique, and inserting,
' updating, deleting, cancelling and restoring rules. Most write operations come as a pair: one
' overload runs the SQL on a connection and transaction supplied by the caller, and the other
' opens its own connection from Login.DBAziendaString, starts a transaction, calls the first, then
' commits or rolls back. Every method logs failures through Utility.LogRecord and returns False,
' -1 or an Errore result instead of throwing. Rows are scoped to the current company
' (Login.Azienda) or to no company, and a STATO of 'A' marks a cancelled rule, while an empty
' STATO marks an active one.
#Region "Imports"
Imports System.Data.Odbc
Imports System.Web
Imports System.Collections.Specialized
Imports System.IO
Imports Ionic.Zip
Imports System.Xml.Serialization
Imports TelnoVan.TelnoVan
#End Region

Partial Public Class FunzioniMagazzino
#Region "Dichiarazioni"

#End Region

#Region "Ubicazioni Sugerite"
    ''' <summary>
    ''' Finds one active rule for the given key columns. It searches the requested warehouse first
    ''' and, only if that finds nothing, rules with an empty MAGAZZINO. Hashvalori maps column names
    ''' to values, and each pair becomes an OR term, so a row matching any one key qualifies. The
    ''' ORDER BY puts the most specific rule first, and only that row is kept. Returns Result
    ''' Record_ok even when nothing matched (Chiave stays 0), or a fresh structure with Result
    ''' Errore on any failure.
    ''' </summary>
    Public Function RecuperaUbicazioneSuggeritaProdotto(ByRef DBdata As OdbcConnection,
                                                        ByRef DBdataTran As OdbcTransaction,
                                                        ByVal Hashvalori As Hashtable,
                                                        ByVal Magazzino As String) As UbicazioneSuggeritaProdotto

        ' The Chiave = 0 test below relies on this fresh structure to signal that no row was read.
        Dim UbicazioneSuggerita As New UbicazioneSuggeritaProdotto
        Try
            'Se non ho nessuna chiave impostata..
            If Hashvalori.Count = 0 Then
                ' An empty table would produce "AND ( )", which is invalid SQL, so empty input is
                ' rejected here and ends as an Errore result through the Catch.
                Throw New Exception("er_Nessun_valore_impostato")
            End If
            'Recupero ubicazione magazzino...
            Dim query As String
            ' Matches rows with no company or with the current company (the single ? bound below),
            ' and only rows whose STATO is empty or null, which excludes rules set to 'A' by
            ' AnnullaUbicazioneSuggerita.
            query = "SELECT * FROM dt_maga_ubi_sugg WHERE ( DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO='' OR STATO IS NULL)"

            query += " AND ( "
            Dim newAnd As Boolean = True
            ' Keys are used directly as column names, so they must be real columns of the table;
            ' only the values pass through ValidateString. For example, {PRODOTTO: "P1", GRUPPO:
            ' "G2"} yields "( PRODOTTO = 'P1' OR GRUPPO = 'G2' )". Hashtable order is unspecified,
            ' but with OR it does not change the result.
            For Each Chiave As DictionaryEntry In Hashvalori
                ' newAnd is True only for the first entry, so "OR " is placed before every term
                ' except the first.
                If newAnd = False Then query += "OR "
                newAnd = False
                query += Chiave.Key & " = '" & Utility.ValidateString(Chiave.Value, MatchType.AlfaNumericPlus) & "' "
            Next

            query += " )"

            ' A Nothing warehouse becomes '', in which case this query already targets the
            ' warehouse-less rules that the fallback also searches.
            query += " AND MAGAZZINO = '" + Utility.ValidateString(If(Magazzino, ""), MatchType.AlfaNumericPlus) + "'"

            ' Within each column, non-empty values sort before empty strings in descending order.
            ' A rule naming a specific PRODOTTO therefore wins over one that only names a
            ' SOTTOGRUPPO, and so on down to CLASSEMERCEOLOGICA.
            query += " ORDER BY PRODOTTO DESC, SOTTOGRUPPO DESC, GRUPPO DESC, FAMIGLIA DESC, MACROFAM DESC, CLASSEMERCEOLOGICA DESC"

            Dim DBCommand As OdbcCommand = Nothing
            ' The transaction is attached only when one is passed, so the lookup also works on a
            ' plain open connection.
            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(query, DBdata)
            Else
                DBCommand = New OdbcCommand(query, DBdata, DBdataTran)
            End If
            ' ODBC binds parameters by position, not by name; this value fills the single ? in the
            ' DITTA clause.
            DBCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")

            Dim DBAdapter As New OdbcDataAdapter(DBCommand)
            Dim DBReader As New DataTable
            DBAdapter.Fill(DBReader)
            ' Only the first row is consumed, which by the ORDER BY is the most specific match.
            ' The enumerator is handed over already positioned on that row.
            Dim Righe As IEnumerator = DBReader.Rows.GetEnumerator
            While Righe.MoveNext
                UbicazioneSuggerita = RiempiStrutturaUbicazioneSuggeritaProdotto(Righe)
                Exit While
            End While

            ' Chiave 0 means the warehouse-specific query returned no row, so the same key filter
            ' is retried against rules with an empty MAGAZZINO.
            If UbicazioneSuggerita.Chiave = 0 Then
                'Se l'ubicazione non c'è per quel magazzino, vado a vedere se trovo quella senza magazzino per iun solo raccordo, sono le regole riordino...
                query = "SELECT * FROM dt_maga_ubi_sugg WHERE ( DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO='' OR STATO IS NULL)"
                query += " AND ( "
                newAnd = True
                For Each Chiave As DictionaryEntry In Hashvalori
                    If newAnd = False Then query += "OR "
                    newAnd = False
                    query += Chiave.Key & " = '" & Utility.ValidateString(Chiave.Value, MatchType.AlfaNumericPlus) & "' "
                Next

                query += " )"

                query += " AND MAGAZZINO = ''"

                query += " ORDER BY PRODOTTO DESC, SOTTOGRUPPO DESC, GRUPPO DESC, FAMIGLIA DESC, MACROFAM DESC, CLASSEMERCEOLOGICA DESC"

                If DBdataTran Is Nothing Then
                    DBCommand = New OdbcCommand(query, DBdata)
                Else
                    DBCommand = New OdbcCommand(query, DBdata, DBdataTran)
                End If
                DBCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")

                DBAdapter = New OdbcDataAdapter(DBCommand)
                ' Fill appends into the same DataTable used above. The enumerator is taken again
                ' afterwards so it walks the rows just loaded.
                DBAdapter.Fill(DBReader)
                Righe = DBReader.Rows.GetEnumerator
                While Righe.MoveNext
                    UbicazioneSuggerita = RiempiStrutturaUbicazioneSuggeritaProdotto(Righe)
                    Exit While
                End While
            End If

            ' Record_ok is also set when both queries found nothing, so callers must check Chiave
            ' to tell a hit from a miss.
            UbicazioneSuggerita.Result = stResult.Record_ok
            Return UbicazioneSuggerita

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Any partly filled structure is discarded, so an error result never carries values
            ' from a half-read row.
            UbicazioneSuggerita = New UbicazioneSuggeritaProdotto
            UbicazioneSuggerita.Result = stResult.Errore
            Return UbicazioneSuggerita
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and delegates to the overload with no transaction. It has no
    ''' declared return type, so it returns an Object that holds the Boolean. True means no other
    ''' rule has the same key columns; False covers both a duplicate and any error.
    ''' </summary>
    Public Function ControllaUnivocitàUbicazioneSuggerita(ByVal ObjUbicazione As UbicazioneSuggeritaProdotto)
        Dim DBData As New OdbcConnection
        Try
            'apro il database
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            'chiamo overload 
            Dim result As Boolean
            Dim myTran As OdbcTransaction = Nothing
            result = ControllaUnivocitàUbicazioneSuggerita(DBData, myTran, ObjUbicazione)
            ' The Finally block closes the connection again only if it is still open, which covers
            ' the exception path.
            DBData.Close()
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Counts rules in the current company scope with the same MAGAZZINO, GRUPPOMAGAZZINO and all
    ''' six classification columns, and returns True only when the count is zero. STATO is not
    ''' filtered, so a cancelled rule still counts as a duplicate. An error returns False, so it
    ''' looks the same as a duplicate to callers.
    ''' </summary>
    Public Function ControllaUnivocitàUbicazioneSuggerita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ObjUbicazione As UbicazioneSuggeritaProdotto)
        Try
            Dim QUERY As String = "SELECT COUNT(*) FROM dt_maga_ubi_sugg WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)"
            QUERY += " AND MAGAZZINO =?"
            QUERY += " AND GRUPPOMAGAZZINO =?"
            QUERY += " AND PRODOTTO =?"
            QUERY += " AND SOTTOGRUPPO =?"
            QUERY += " AND GRUPPO =?"
            QUERY += " AND FAMIGLIA =?"
            QUERY += " AND MACROFAM =?"
            QUERY += " AND CLASSEMERCEOLOGICA =?"
            'If la chiave è valorizzata vuol dire che l'invoco in modifica, quindi devo escludere me stessa
            If ObjUbicazione.Chiave > 0 Then
                QUERY += " AND CHIAVE <> " & ObjUbicazione.Chiave
            End If
            Dim MyCommand As New OdbcCommand(QUERY, DBdata, DBdataTran)
            MyCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            ' Parameters must be added in the same order as the ? placeholders above. Appending ""
            ' turns Nothing into an empty string, so an unset field compares against ''.
            MyCommand.Parameters.AddWithValue("MAGAZZINO", ObjUbicazione.Magazzino & "")
            MyCommand.Parameters.AddWithValue("GRUPPOMAGAZZINO", ObjUbicazione.GruppoMagazzino & "")
            MyCommand.Parameters.AddWithValue("PRODOTTO", ObjUbicazione.Prodotto & "")
            MyCommand.Parameters.AddWithValue("SOTTOGRUPPO", ObjUbicazione.SottoGruppo & "")
            MyCommand.Parameters.AddWithValue("GRUPPO", ObjUbicazione.Gruppo & "")
            MyCommand.Parameters.AddWithValue("FAMIGLIA", ObjUbicazione.Famiglia & "")
            MyCommand.Parameters.AddWithValue("MACROFAM", ObjUbicazione.MacroFamiglia & "")
            MyCommand.Parameters.AddWithValue("CLASSEMERCEOLOGICA", ObjUbicazione.ClasseMerceologica & "")
            ' ExecuteScalar returns an Object, which is compared with 0 through late binding.
            If MyCommand.ExecuteScalar > 0 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new active rule and returns its new key, or -1 on any failure. The key is computed
    ''' as MAX(CHIAVE) + 1 inside the caller's connection and transaction, so both statements see
    ''' the same transaction's data. Audit columns take the current timestamp, Login.Utente and
    ''' Login.ApplicazioneDelTab.
    ''' </summary>
    Public Function InserisciUbicazioneSuggerita(ByRef DBdata As OdbcConnection,
                                                 ByRef DBdataTran As OdbcTransaction,
                                                 ByVal Magazzino As String,
                                                 ByVal Gruppomagazzino As String,
                                                 ByVal Prodotto As String,
                                                 ByVal Sottogruppo As String,
                                                 ByVal Gruppo As String,
                                                 ByVal Famiglia As String,
                                                 ByVal Macrofamiglia As String,
                                                 ByVal ClasseMerceologica As String,
                                                 ByVal Ubicazione As String,
                                                 ByVal Scaffale As String,
                                                 ByVal Area As String) As Integer

        Dim chiave As Integer
        Try
            'Incremento la chiave di testa
            chiave = 1
            ' MAX is taken over the whole table, not per company, so keys do not repeat across
            ' companies. On an empty table MAX returns NULL, which becomes "" and leaves chiave at
            ' 1; a maximum of 41 gives 42.
            Dim strsql As String = "SELECT MAX(CHIAVE) FROM dt_maga_ubi_sugg"
            Dim mycmd As New OdbcCommand(strsql, DBdata, DBdataTran)
            Dim result As String = mycmd.ExecuteScalar & ""
            If result <> "" Then
                chiave = Integer.Parse(result) + 1
            End If

            strsql = "INSERT INTO dt_maga_ubi_sugg (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            strsql &= "CHIAVE,MAGAZZINO,GRUPPOMAGAZZINO,PRODOTTO,SOTTOGRUPPO,GRUPPO,FAMIGLIA,MACROFAM,CLASSEMERCEOLOGICA,UBICAZIONE,SCAFFALE,AREA)"
            ' The three ? placeholders map, in order, to the PWUTENTE, PWPROGRAMMA and DITTA
            ' parameters added below. The empty STATO makes the new row visible to
            ' RecuperaUbicazioneSuggeritaProdotto at once.
            strsql &= " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,'',"
            strsql &= "'" & chiave & "',"
            strsql &= "'" & Utility.ValidateString(Magazzino, MatchType.AlfaNumericPlus) & "',"
            strsql &= "'" & Utility.ValidateString(Gruppomagazzino, MatchType.AlfaNumericPlus) & "',"
            strsql &= "'" & Utility.ValidateString(Prodotto, MatchType.AlfaNumericPlus) & "',"
            strsql &= "'" & Utility.ValidateString(Sottogruppo, MatchType.AlfaNumericPlus) & "',"
            strsql &= "'" & Utility.ValidateString(Gruppo, MatchType.AlfaNumericPlus) & "',"
            strsql &= "'" & Utility.ValidateString(Famiglia, MatchType.AlfaNumericPlus) & "',"
            strsql &= "'" & Utility.ValidateString(Macrofamiglia, MatchType.AlfaNumericPlus) & "',"
            strsql &= "'" & Utility.ValidateString(ClasseMerceologica, MatchType.AlfaNumericPlus) & "',"
            strsql &= "'" & Utility.ValidateString(Ubicazione, MatchType.AlfaNumericPlus) & "',"
            strsql &= "'" & Utility.ValidateString(Scaffale, MatchType.AlfaNumericPlus) & "',"
            strsql &= "'" & Utility.ValidateString(Area, MatchType.AlfaNumericPlus) & "')"

            mycmd = New OdbcCommand(strsql, DBdata, DBdataTran)
            mycmd.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            mycmd.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            mycmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            ' Exactly one row must be inserted; otherwise the exception is logged and -1 is
            ' returned instead of the key.
            If mycmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciUbicazioneSuggerita_" & chiave)
            End If

            Return chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Declared As String although the insert returns an Integer, so the key or -1 comes back as
    ''' text, such as "42" or "-1". A -1 is rethrown so the failure is logged again at this level
    ''' before -1 is returned.
    ''' </summary>
    Public Function InserisciUbicazioneSuggeritaDaObj(ByRef DBdata As OdbcConnection,
                                                 ByRef DBdataTran As OdbcTransaction, ByVal ObjUbicazione As UbicazioneSuggeritaProdotto) As String
        Try
            Dim result As Integer
            result = InserisciUbicazioneSuggerita(DBdata, DBdataTran, ObjUbicazione.Magazzino, ObjUbicazione.GruppoMagazzino, ObjUbicazione.Prodotto,
                                                  ObjUbicazione.SottoGruppo, ObjUbicazione.Gruppo, ObjUbicazione.Famiglia, ObjUbicazione.MacroFamiglia,
                                                  ObjUbicazione.ClasseMerceologica, ObjUbicazione.Ubicazione, ObjUbicazione.Scaffale, ObjUbicazione.Area)
            If result = -1 Then Throw New Exception("er_InserisciUbicazioneSuggeritaDaObj")
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Same as the overload above, but it passes no transaction, so the MAX read and the INSERT run
    ''' as separate statements on the caller's connection.
    ''' </summary>
    Public Function InserisciUbicazioneSuggeritaDaObj(ByRef DBdata As OdbcConnection, ByVal ObjUbicazione As UbicazioneSuggeritaProdotto) As String
        Try
            Dim result As Integer
            result = InserisciUbicazioneSuggerita(DBdata, Nothing, ObjUbicazione.Magazzino, ObjUbicazione.GruppoMagazzino, ObjUbicazione.Prodotto,
                                                  ObjUbicazione.SottoGruppo, ObjUbicazione.Gruppo, ObjUbicazione.Famiglia, ObjUbicazione.MacroFamiglia,
                                                  ObjUbicazione.ClasseMerceologica, ObjUbicazione.Ubicazione, ObjUbicazione.Scaffale, ObjUbicazione.Area)
            If result = -1 Then Throw New Exception("er_InserisciUbicazioneSuggeritaDaObj")
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection without a transaction and closes it before checking the result. The
    ''' key or -1 is returned as text, as in the other overloads.
    ''' </summary>
    Public Function InserisciUbicazioneSuggeritaDaObj(ByVal ObjUbicazione As UbicazioneSuggeritaProdotto) As String
        Dim DBdata As New OdbcConnection
        Try
            'apro il database
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim result As Integer
            result = InserisciUbicazioneSuggerita(DBdata, Nothing, ObjUbicazione.Magazzino, ObjUbicazione.GruppoMagazzino, ObjUbicazione.Prodotto,
                                                  ObjUbicazione.SottoGruppo, ObjUbicazione.Gruppo, ObjUbicazione.Famiglia, ObjUbicazione.MacroFamiglia,
                                                  ObjUbicazione.ClasseMerceologica, ObjUbicazione.Ubicazione, ObjUbicazione.Scaffale, ObjUbicazione.Area)
            DBdata.Close()
            If result = -1 Then Throw New Exception("er_InserisciUbicazioneSuggeritaDaObj")
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Overwrites every key and location column of rule Chiave and refreshes the audit columns. It
    ''' returns True only when exactly one row was updated. STATO is not touched, so a cancelled
    ''' rule stays cancelled after an edit.
    ''' </summary>
    Public Function ModificaUbicazioneSuggerita(ByRef DBdata As OdbcConnection,
                                                 ByRef DBdataTran As OdbcTransaction,
                                                 ByVal Chiave As Integer,
                                                 ByVal Magazzino As String,
                                                 ByVal Gruppomagazzino As String,
                                                 ByVal Prodotto As String,
                                                 ByVal Sottogruppo As String,
                                                 ByVal Gruppo As String,
                                                 ByVal Famiglia As String,
                                                 ByVal Macrofamiglia As String,
                                                 ByVal ClasseMerceologica As String,
                                                 ByVal Ubicazione As String,
                                                 ByVal Scaffale As String,
                                                 ByVal Area As String) As Boolean


        Try
            ' The license check comes before any SQL is built, so nothing is written without a
            ' valid license.
            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            Dim strsql As String = ""

            strsql = "UPDATE dt_maga_ubi_sugg SET "
            strsql += " PWDATA=CURRENT_TIMESTAMP,"
            strsql += " PWUTENTE=?,"
            strsql += " PWPROGRAMMA=?,"
            strsql += " MAGAZZINO = '" + Utility.ValidateString(Magazzino, MatchType.AlfaNumericPlus) + "',"
            strsql += " GRUPPOMAGAZZINO = '" + Utility.ValidateString(Gruppomagazzino, MatchType.AlfaNumericPlus) + "',"
            strsql += " PRODOTTO = '" + Utility.ValidateString(Prodotto, MatchType.AlfaNumericPlus) + "',"
            strsql += " SOTTOGRUPPO = '" + Utility.ValidateString(Sottogruppo, MatchType.AlfaNumericPlus) + "',"
            strsql += " GRUPPO = '" + Utility.ValidateString(Gruppo, MatchType.AlfaNumericPlus) + "',"
            strsql += " FAMIGLIA = '" + Utility.ValidateString(Famiglia, MatchType.AlfaNumericPlus) + "',"
            strsql += " MACROFAM = '" + Utility.ValidateString(Macrofamiglia, MatchType.AlfaNumericPlus) + "',"
            strsql += " CLASSEMERCEOLOGICA = '" + Utility.ValidateString(ClasseMerceologica, MatchType.AlfaNumericPlus) + "',"
            strsql += " UBICAZIONE = '" + Utility.ValidateString(Ubicazione, MatchType.AlfaNumericPlus) + "',"
            strsql += " SCAFFALE = '" + Utility.ValidateString(Scaffale, MatchType.AlfaNumericPlus) + "',"
            strsql += " AREA = '" + Utility.ValidateString(Area, MatchType.AlfaNumericPlus) + "'"

            ' Chiave is an Integer, so it is concatenated without quotes.
            strsql += " WHERE CHIAVE = " & Chiave

            Dim Mycommand As New OdbcCommand(strsql, DBdata, DBdataTran)
            Mycommand.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            Mycommand.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' An unknown key updates zero rows, which throws here and is reported as False.
            If Mycommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaUbicazioneSuggerita_" & Chiave)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wraps the update in its own connection and transaction: the change is committed only when
    ''' the inner overload returns True, and is otherwise rolled back.
    ''' </summary>
    Public Function ModificaUbicazioneSuggerita(ByVal Chiave As Integer,
                                                 ByVal Magazzino As String,
                                                 ByVal Gruppomagazzino As String,
                                                 ByVal Prodotto As String,
                                                 ByVal Sottogruppo As String,
                                                 ByVal Gruppo As String,
                                                 ByVal Famiglia As String,
                                                 ByVal Macrofamiglia As String,
                                                 ByVal ClasseMerceologica As String,
                                                 ByVal Ubicazione As String,
                                                 ByVal Scaffale As String,
                                                 ByVal Area As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTrans As OdbcTransaction = Nothing
        Try

            'apro il database
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTrans = DBData.BeginTransaction
            If Not ModificaUbicazioneSuggerita(DBData, DBTrans, Chiave, Magazzino, Gruppomagazzino, Prodotto, Sottogruppo, Gruppo, Famiglia,
                                               Macrofamiglia, ClasseMerceologica, Ubicazione, Scaffale, Area) Then
                Throw New Exception("er_ModificaUbicazioneSuggerita_" & Chiave)
            End If
            DBTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' DBTrans is still Nothing if Open or BeginTransaction failed, so a rollback is
            ' attempted only when a transaction was actually started.
            If Not DBTrans Is Nothing Then DBTrans.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' On success the connection is already closed; this closes it on the error paths.
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and transaction for the physical delete, committing only when
    ''' exactly one row was removed.
    ''' </summary>
    Public Function EliminaUbicazioneSuggerita(ByVal ChiaveSuggerimento As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTrans As OdbcTransaction = Nothing
        Try
            'Apro Database
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTrans = DBData.BeginTransaction
            If Not EliminaUbicazioneSuggerita(DBData, DBTrans, ChiaveSuggerimento) Then
                Throw New Exception("er_EliminaUbicazioneSuggerita_" & ChiaveSuggerimento)
            End If
            DBTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If Not DBTrans Is Nothing Then DBTrans.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Removes the row permanently through Utility.DeleteRecord, filtered on CHIAVE. Success
    ''' requires the call to report exactly 1. Unlike AnnullaUbicazioneSuggerita, the rule cannot be
    ''' restored afterwards.
    ''' </summary>
    Public Function EliminaUbicazioneSuggerita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveSuggerimento As Integer) As Boolean
        Try
            Dim Filters As New Collections.Specialized.StringCollection
            Filters.Add("CHIAVE='" & ChiaveSuggerimento & "'")
            If (Not Utility.DeleteRecord(DBdata, DBdataTran, "dt_maga_ubi_sugg", Filters, True) = 1) Then
                Throw New Exception("er_EliminaUbicazioneSuggerita_" & ChiaveSuggerimento)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the cancel in its own transaction and rolls back if the inner overload does not report
    ''' success.
    ''' </summary>
    Public Function AnnullaUbicazioneSuggerita(ByVal ChiaveSuggerimento As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTrans As OdbcTransaction = Nothing
        Try
            'Apro Database
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTrans = DBData.BeginTransaction
            If Not AnnullaUbicazioneSuggerita(DBData, DBTrans, ChiaveSuggerimento) Then
                Throw New Exception("er_AnnullaUbicazioneSuggerita_" & ChiaveSuggerimento)
            End If
            DBTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If Not DBTrans Is Nothing Then DBTrans.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Cancels a rule without deleting it by setting STATO to 'A'. The row then fails the STATO
    ''' filter in RecuperaUbicazioneSuggeritaProdotto but still counts in the uniqueness check.
    ''' RipristinaUbicazioneSuggerita reverses this.
    ''' </summary>
    Public Function AnnullaUbicazioneSuggerita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveSuggerimento As Integer) As Boolean
        Try
            Dim strsql As String = "UPDATE dt_maga_ubi_sugg "
            strsql &= "SET STATO = 'A'"
            strsql &= "WHERE CHIAVE = " & ChiaveSuggerimento
            Dim Mycommand As New OdbcCommand(strsql, DBdata, DBdataTran)
            ' Zero affected rows means the key does not exist, which is reported as False.
            If Mycommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_AnnullaUbicazioneSuggerita_" & ChiaveSuggerimento)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the restore in its own transaction and rolls back unless exactly one row was changed.
    ''' </summary>
    Public Function RipristinaUbicazioneSuggerita(ByVal ChiaveSuggerimento As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTrans As OdbcTransaction = Nothing
        Try
            'Apro Database
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTrans = DBData.BeginTransaction
            If Not RipristinaUbicazioneSuggerita(DBData, DBTrans, ChiaveSuggerimento) Then
                Throw New Exception("er_RipristinaUbicazioneSuggerita_" & ChiaveSuggerimento)
            End If
            DBTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If Not DBTrans Is Nothing Then DBTrans.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sets STATO back to '', making the rule active again for lookups. The previous state is not
    ''' checked, so restoring a rule that is already active also succeeds as long as the key exists.
    ''' </summary>
    Public Function RipristinaUbicazioneSuggerita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveSuggerimento As Integer) As Boolean
        Try
            Dim strsql As String = "UPDATE dt_maga_ubi_sugg "
            strsql &= "SET STATO = ''"
            strsql &= "WHERE CHIAVE = " & ChiaveSuggerimento
            Dim Mycommand As New OdbcCommand(strsql, DBdata, DBdataTran)
            If Mycommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_RipristinaUbicazioneSuggerita_" & ChiaveSuggerimento)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
