' Reads, writes and deletes saved statistics search parameters kept in two tables: a header table
' st_pararicerche_head keyed by CHIAVE, and st_pararicerche, whose detail rows point to a header
' through RICERCA. Most operations come as a pair. A wrapper opens a connection from
' Login.DBAziendaString, starts a transaction where it writes, calls the overload that takes the
' open connection and transaction, then commits or rolls back. That overload does the SQL work and
' turns any exception into a logged False or Nothing. Reads and deletes are limited to the current
' company by the DITTA filter, and rows with a null or empty DITTA are visible to every company.
' EliminaRicerche chains RecuperaRicerche and EliminaRicercaDaChiave inside one transaction, so a
' partial delete is rolled back.
Imports System.Collections
Imports TelnoVan.TelnoVan
Imports System.Runtime.CompilerServices

Partial Public Class FunzioniStatistiche

#Region "Gestione metodi x il salvataggio dei parametri ricerca"
    ''' <summary>
    ''' Runs the header update in its own transaction. A False from the inner overload is turned
    ''' into an exception, so the catch block rolls back and the caller gets False. The Finally
    ''' closes the connection when an exception skipped the early Close.
    ''' </summary>
    Public Function ModificaTestataRicerca(ByVal Chiave As Integer, ByVal NomeRicerca As String _
                                               , Condividi As Boolean) As Boolean
        Dim myConn As New Odbc.OdbcConnection
        Dim myTrans As Odbc.OdbcTransaction = Nothing

        Try
            myConn.ConnectionString = Login.DBAziendaString
            myConn.Open()
            myTrans = myConn.BeginTransaction
            If Me.ModificaTestataRicerca(myConn, myTrans, Chiave, NomeRicerca, Condividi) = False Then
                Throw New Exception("er_ModificaTestataRicerca_" & Chiave)
            End If
            myTrans.Commit()

            myConn.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not (myTrans Is Nothing) Then
                myTrans.Rollback()
            End If
            Return False
        Finally
            If Not (myConn.State = ConnectionState.Closed) Then myConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Stamps a header row with the current user, the trimmed name, today's date and the share
    ''' flag. The single ? marker is filled by position with the UTENTE parameter, because ODBC
    ''' binds by order, not by name. Exactly one row must change: an unknown CHIAVE (zero rows) or a
    ''' multiple match throws, is logged and gives False, and commit or rollback is left to the
    ''' caller.
    ''' </summary>
    Public Function ModificaTestataRicerca(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal NomeRicerca As String _
                                           , Condividi As Boolean) As Boolean

        Try
            Dim mySql As String
            mySql = "UPDATE st_pararicerche_head SET UTENTE = ?,"
            mySql = mySql & " NOMERICERCA = '" & Utility.ValidateString((If(NomeRicerca, "")).Trim) & "', "
            ' DATA is written as an eight-digit yyyyMMdd number. A header touched here therefore
            ' no longer has DATA=0 and drops out of the unnamed-only filter in RecuperaRicerche.
            mySql = mySql & " DATA = " & Date.Now.ToString("yyyyMMdd") & ","
            mySql = mySql & " CONDIVIDI = " & Utility.Convert_BooleanToInt(Condividi)

            mySql = mySql & " WHERE CHIAVE = " & Chiave

            Dim myCmd As New Odbc.OdbcCommand(mySql, DBData, DBDataTran)
            myCmd.Parameters.AddWithValue("@UTENTE", If(Login.Utente, ""))
            If myCmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaRicercaDaChiave_" & Chiave)
            End If
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Recupera le chiavi delle ricerche salvate
    ''' </summary>
    ''' <param name="Sessione">mandare la stringa vuota per prendere tutte le sessioni</param>
    ''' <param name="Applicazione">mandare la stringa vuota per prendere tutte le possibili applicazioni</param>
    ''' <returns>Array list con chiavi di ricerca oppure nothing in caso di errori</returns>
    Public Function RecuperaRicerche(ByVal Sessione As String, ByVal Applicazione As String, ByVal EliminaSalvate As Boolean) As ArrayList
        ' Opens its own connection without a transaction, since it only reads. The list, or
        ' Nothing, from the worker overload is passed back unchanged.
        Dim myConn As New Odbc.OdbcConnection

        Try
            myConn.ConnectionString = Login.DBAziendaString
            myConn.Open()
            Dim resp As ArrayList

            Dim myTrans As Odbc.OdbcTransaction = Nothing

            resp = Me.RecuperaRicerche(myConn, myTrans, Sessione, Applicazione, EliminaSalvate)
            myConn.Close()

            Return resp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If myConn.State = ConnectionState.Open Then myConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for callers that hold an open connection but no transaction. It
    ''' forwards Nothing, so the worker builds a command without attaching a transaction.
    ''' </summary>
    Public Function RecuperaRicerche(ByRef DBdata As Odbc.OdbcConnection, ByVal Sessione As String, ByVal Applicazione As String, ByVal EliminaSalvate As Boolean) As ArrayList

        Try
            Return Me.RecuperaRicerche(DBdata, CType(Nothing, Odbc.OdbcTransaction), Sessione, Applicazione, EliminaSalvate)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the key query from optional filters. An empty Sessione or Applicazione drops its
    ''' condition, so passing both empty with EliminaSalvate True returns every header key visible
    ''' to the company. Parameters are added in the same order as their ? markers: DITTA, then
    ''' PROGRAMMA, then SESSIONE. Reordering either the SQL pieces or the AddWithValue calls would
    ''' bind values to the wrong columns.
    ''' </summary>
    Public Function RecuperaRicerche(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Sessione As String, ByVal Applicazione As String, ByVal EliminaSalvate As Boolean) As ArrayList
        Try
            Dim mySql As String = "SELECT CHIAVE FROM st_pararicerche_head WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) "
            If Not Applicazione = "" Then
                mySql = mySql & " AND PROGRAMMA=?"
            End If
            If Not Sessione = "" Then
                mySql = mySql & " AND SESSIONE=?"
            End If
            ' With EliminaSalvate False, only headers with empty UTENTE, empty NOMERICERCA and
            ' DATA 0 are kept. For example, a header stamped by ModificaTestataRicerca with
            ' today's date no longer matches.
            If Not EliminaSalvate Then
                mySql = mySql & " AND UTENTE='' AND DATA=0 AND NOMERICERCA=''"
            End If

            Dim myCmd As Odbc.OdbcCommand = Nothing
            ' A command on a connection with a pending transaction must be given that transaction,
            ' so the transaction argument is attached only when one is present.
            If DBdataTran Is Nothing Then
                myCmd = New Odbc.OdbcCommand(mySql, DBdata)
            Else
                myCmd = New Odbc.OdbcCommand(mySql, DBdata, DBdataTran)
            End If
            myCmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            If Not Applicazione = "" Then
                myCmd.Parameters.AddWithValue("@PROGRAMMA", Applicazione)
            End If
            If Not Sessione = "" Then
                myCmd.Parameters.AddWithValue("@SESSIONE", Sessione)
            End If
            Dim myDA As New Odbc.OdbcDataAdapter(myCmd)
            Dim myDT As New DataTable
            myDA.Fill(myDT)
            ' Each CHIAVE is added as the raw object from its row. An empty result gives an empty
            ' list, not Nothing, which lets callers tell "no matches" apart from an error.
            Dim myEnum As IEnumerator = myDT.Rows.GetEnumerator
            Dim listakeyRicerche As New ArrayList
            While myEnum.MoveNext
                listakeyRicerche.Add(myEnum.Current.Item("CHIAVE"))
            End While
            Return listakeyRicerche
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Effetua l'eliminazione sia della tabella st_pararicerche degli elementi che della tabella header st_pararicerche_head dalla chiave passata
    ''' </summary>
    ''' <returns>boolean</returns>
    Public Function EliminaRicercaDaChiave(ByVal Chiave As Integer) As Boolean
        ' Wraps both deletes in one transaction, so the detail rows and the header are removed
        ' together. A False from the worker is raised as an exception to force the rollback.
        Dim myConn As New Odbc.OdbcConnection
        Dim myTrans As Odbc.OdbcTransaction = Nothing
        Try
            myConn.ConnectionString = Login.DBAziendaString
            myConn.Open()
            myTrans = myConn.BeginTransaction


            Dim resp As Boolean
            resp = EliminaRicercaDaChiave(myConn, myTrans, Chiave)
            If resp = False Then
                Throw New Exception("er_EliminaRicercaDaChiave_" & Chiave)
            End If

            myTrans.Commit()
            myConn.Close()
            Return resp

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not (myTrans Is Nothing) Then
                myTrans.Rollback()
            End If
            Return False
        Finally
            If myConn.State = ConnectionState.Open Then myConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Effetua l'eliminazione sia della tabella st_pararicerche degli elementi che della tabella header st_pararicerche_head dalla chiave passata
    ''' </summary>
    ''' <returns>boolean</returns>
    Public Function EliminaRicercaDaChiave(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim mySql As String

            ' Detail rows go first, matched by RICERCA = Chiave, then the header by CHIAVE. Both
            ' statements keep the company filter, so rows belonging to another DITTA are left
            ' untouched. Only a negative row count counts as failure, so a key with no rows still
            ' returns True.
            mySql = "DELETE FROM st_pararicerche WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND RICERCA = " & Chiave
            Dim myCmd As New Odbc.OdbcCommand(mySql, DBData, DBDataTran)
            myCmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            If myCmd.ExecuteNonQuery < 0 Then
                Throw New Exception("er_DELETE st_pararicerche RICERCA = " & Chiave)
            End If

            mySql = "DELETE FROM st_pararicerche_head WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND CHIAVE = " & Chiave
            myCmd = New Odbc.OdbcCommand(mySql, DBData, DBDataTran)
            myCmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            If myCmd.ExecuteNonQuery < 0 Then
                Throw New Exception("er_DELETE st_pararicerche_head CHIAVE = " & Chiave)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every search that matches the filters in a single transaction. A failure on any key
    ''' rolls back the deletes already made for earlier keys.
    ''' </summary>
    Public Function EliminaRicerche(ByVal Sessione As String, ByVal Applicazione As String, ByVal EliminaSalvate As Boolean) As Boolean
        Dim myConn As New Odbc.OdbcConnection
        Dim myTrans As Odbc.OdbcTransaction = Nothing
        Try
            myConn.ConnectionString = Login.DBAziendaString
            myConn.Open()
            myTrans = myConn.BeginTransaction

            Dim resp As Boolean
            resp = EliminaRicerche(myConn, myTrans, Sessione, Applicazione, EliminaSalvate)
            If resp = False Then
                Throw New Exception("er_EliminaRicerche SESSIONE:" & Sessione & " APPLICAZIONE:" & Applicazione)
            End If

            myTrans.Commit()
            myConn.Close()

            Return resp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not (myTrans Is Nothing) Then
                myTrans.Rollback()
            End If
            Return False
        Finally
            If myConn.State = ConnectionState.Open Then myConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads the keys with RecuperaRicerche on the same connection and transaction, then deletes
    ''' them one at a time. A Nothing key list means the read failed and is raised as an error. An
    ''' empty list deletes nothing and returns True. The first key that fails stops the loop and
    ''' returns False without trying the remaining keys.
    ''' </summary>
    Public Function EliminaRicerche(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Sessione As String, ByVal Applicazione As String, ByVal EliminaSalvate As Boolean) As Boolean
        Try

            Dim listakeyRicerche As ArrayList, mysql As String
            listakeyRicerche = Me.RecuperaRicerche(DBData, DBDataTran, Sessione, Applicazione, EliminaSalvate)

            If listakeyRicerche Is Nothing Then
                Throw New Exception("er_RecuperaRicerche SESSIONE:" & Sessione & " APPLICAZIONE:" & Applicazione & " ELIMINASALVATE:" & EliminaSalvate)
            Else
                mysql = ""
                ' The For Each loop variable converts each key object to Integer. A value that
                ' cannot convert throws and ends in False.
                For Each myvar As Integer In listakeyRicerche
                    If Not Me.EliminaRicercaDaChiave(DBData, DBDataTran, myvar) Then
                        Throw New Exception("er_EliminaRicercaDaChiave_" & myvar)
                    End If
                Next
                Return True
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the row the enumerator currently points at into a new Parametro, so the caller must
    ''' already have called MoveNext and got True. Only STATO is checked for DBNull or Nothing, and
    ''' it becomes an empty string in that case. The other columns are assigned as read. If any
    ''' assignment throws, the error is logged and Nothing is returned instead of a half-filled
    ''' structure. CONFPIVOT fills the Pivot field.
    ''' </summary>
    Private Function RiempiStrutturaParametro(ByVal RigheDati As IEnumerator) As Parametro
        Try
            Dim Tmp As New Parametro
            If Not RigheDati.Current.Item("STATO") Is System.DBNull.Value AndAlso Not RigheDati.Current.Item("STATO") Is Nothing Then
                Tmp.Stato = RigheDati.Current.Item("STATO")
            Else
                Tmp.Stato = ""
            End If
            Tmp.Chiave = RigheDati.Current.Item("CHIAVE")
            Tmp.UtenteCreazione = RigheDati.Current.Item("UTENTECREAZIONE")
            Tmp.DataCreazione = RigheDati.Current.Item("DATACREAZIONE")
            Tmp.Sessione = RigheDati.Current.Item("SESSIONE")
            Tmp.Ricerca = RigheDati.Current.Item("RICERCA")
            Tmp.Programma = RigheDati.Current.Item("PROGRAMMA")
            Tmp.Campo = RigheDati.Current.Item("CAMPO")
            Tmp.Valore = RigheDati.Current.Item("VALORE")
            Tmp.Modalita = RigheDati.Current.Item("MODALITA")
            Tmp.Ordine = RigheDati.Current.Item("ORDINE")
            Tmp.Descrizione = RigheDati.Current.Item("DESCRIZIONE")
            Tmp.Subtotale = RigheDati.Current.Item("SUBTOTALE")
            Tmp.ModalitaSubtotale = RigheDati.Current.Item("MODALITASUBTOTALE")
            Tmp.Pivot = RigheDati.Current.Item("CONFPIVOT")
            Return Tmp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' metodo per assegnare in modo corretto i campi della tabella relativa ai parametri in una struttura dedicata
    ''' </summary>
    Public Function RecuperaSingoloParametro(ByRef DBData As Odbc.OdbcConnection, ByVal Programma As String, ByVal Ricerca As Integer, ByVal Campo As String) As Parametro
        ' Looks up the active parameter (STATO null or empty) for one search, program and field.
        ' When several rows match, the loop keeps overwriting Tmp, so the last row read is the one
        ' returned. With no rows Tmp stays Nothing, the same result as an error. The query has no
        ' ORDER BY, so which row comes last depends on the database.
        Try
            Dim Tmp As Parametro, Cmd As Odbc.OdbcCommand, da As Odbc.OdbcDataAdapter, dt As DataTable, enumeratoreRigheDati As IEnumerator
            Tmp = Nothing

            '*************************************
            'preparo la stringa per il reperimento dati da riportare in griglia
            Dim sqlstringa As String = "SELECT * FROM st_pararicerche WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            sqlstringa = sqlstringa & " AND (STATO IS NULL OR STATO='')"
            sqlstringa = sqlstringa & " AND RICERCA=" & Ricerca
            sqlstringa = sqlstringa & " AND PROGRAMMA=?"
            sqlstringa = sqlstringa & " AND CAMPO=?"

            Cmd = New Odbc.OdbcCommand(sqlstringa, DBData)
            ' The three ? markers are DITTA, PROGRAMMA and CAMPO, bound in that order. RICERCA is
            ' an Integer written straight into the text.
            Cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Cmd.Parameters.AddWithValue("@PROGRAMMA", If(Programma, ""))
            Cmd.Parameters.AddWithValue("@CAMPO", If(Campo, ""))
            da = New Odbc.OdbcDataAdapter(Cmd)
            dt = New DataTable
            da.Fill(dt)
            enumeratoreRigheDati = dt.Rows.GetEnumerator
            While enumeratoreRigheDati.MoveNext
                '*****************************************
                'costruisco la struttura dedicata
                Tmp = RiempiStrutturaParametro(enumeratoreRigheDati)
            End While
            Return Tmp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Collects the active parameters of one search whose CAMPO starts with dettaglio_, valore_ or
    ''' formula_, read in ORDINE order. Returns Nothing if the query throws.
    ''' </summary>
    Public Function RecuperaParametriPerOLAP(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveRicerca As Integer) As SortedList
        Dim Cmd As Odbc.OdbcCommand, da As Odbc.OdbcDataAdapter, dt As DataTable, enumeratoreRigheDati As IEnumerator
        Dim ElencoParamentri As SortedList, ContatoreChiaveLista As Integer
        Try
            Dim SQLtemp = "SELECT * FROM st_pararicerche WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            SQLtemp = SQLtemp & " AND (STATO IS NULL OR STATO='')"
            SQLtemp = SQLtemp & " AND RICERCA=" & ChiaveRicerca
            SQLtemp = SQLtemp & " AND (CAMPO LIKE 'dettaglio_%' OR CAMPO LIKE 'valore_%' OR CAMPO LIKE 'formula_%')"
            SQLtemp = SQLtemp & " ORDER BY ORDINE"


            Cmd = New Odbc.OdbcCommand(SQLtemp, DBdata)
            Cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            da = New Odbc.OdbcDataAdapter(Cmd)
            dt = New DataTable
            da.Fill(dt)
            ElencoParamentri = New SortedList
            enumeratoreRigheDati = dt.Rows.GetEnumerator
            ' Each key is a four-digit counter plus the field name. For example, the first row
            ' with CAMPO valore_x gets the key 0001_valore_x and the next row gets 0002_ followed
            ' by its field. The SortedList therefore keeps the query's ORDINE order, and two rows
            ' with the same CAMPO still get distinct keys. The zero padding keeps this order for
            ' up to 9999 rows.
            ContatoreChiaveLista = 1
            While enumeratoreRigheDati.MoveNext
                '*****************************************
                'costruisco la struttura dedicata
                ElencoParamentri.Add((ContatoreChiaveLista.ToString.PadLeft(4, "0"c) & "_") & enumeratoreRigheDati.Current.Item("CAMPO"), RiempiStrutturaParametro(enumeratoreRigheDati))
                ContatoreChiaveLista = ContatoreChiaveLista + 1
            End While
            Return ElencoParamentri
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Inserts one parameter row in its own transaction. The worker's result is returned as is, and
    ''' the transaction is committed whatever that result is, because the worker catches its own
    ''' errors. Rollback here happens only when opening, committing or the call itself throws.
    ''' </summary>
    Public Function SalvaInTabellaDatiParametriStatistiche(ByVal Applicazione As String, ByVal Sessione As String, ByVal Ricerca As String, ByVal Campo As String, ByVal Valore As String, ByVal ModRigaParametri As Object, ByVal Ordine As Integer, ByVal Descrizione As String, ByVal Subtotale As Boolean, ByVal ModalitaSubtotale As String, ByVal Pivot As ConfigCampoPivot) As Boolean
        Dim myConn As New Odbc.OdbcConnection
        Dim myTrans As Odbc.OdbcTransaction = Nothing

        Try

            myConn.ConnectionString = Login.DBAziendaString
            myConn.Open()
            myTrans = myConn.BeginTransaction


            Dim resp As Boolean
            resp = SalvaInTabellaDatiParametriStatistiche(myConn, myTrans, Applicazione, Sessione, Ricerca, Campo, Valore, ModRigaParametri, Ordine, Descrizione, Subtotale, ModalitaSubtotale, Pivot)

            myTrans.Commit()
            myConn.Close()

            Return resp

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not (myTrans Is Nothing) Then
                myTrans.Rollback()
            End If
            Return False
        Finally
            If myConn.State = ConnectionState.Open Then myConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts a detail row for search Ricerca. CHIAVE is computed inside the statement as the
    ''' table's highest CHIAVE plus one, or 1 when the table is empty. DATACREAZIONE comes from the
    ''' database clock. Ricerca must be a numeric string, otherwise Integer.Parse throws and the
    ''' call returns False. Success requires exactly one inserted row.
    ''' </summary>
    Public Function SalvaInTabellaDatiParametriStatistiche(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Applicazione As String, ByVal Sessione As String, ByVal Ricerca As String, ByVal Campo As String, ByVal Valore As String, ByVal ModRigaParametri As Object, ByVal Ordine As Integer, ByVal Descrizione As String, ByVal Subtotale As Boolean, ByVal ModalitaSubtotale As String, ByVal Pivot As ConfigCampoPivot) As Boolean
        Try
            Dim SQLTemp As String, myCmdPAR As System.Data.Odbc.OdbcCommand
            SQLTemp = "INSERT INTO st_pararicerche(UTENTECREAZIONE,DATACREAZIONE,STATO,DITTA,CHIAVE,INUSE,USERINUSE,PRGINUSE,SESSIONE,RICERCA,PROGRAMMA,CAMPO,VALORE,MODALITA,ORDINE,DESCRIZIONE,SUBTOTALE,MODALITASUBTOTALE,CONFPIVOT) VALUES("
            ' STATO, INUSE, USERINUSE and PRGINUSE start as empty strings or 0. The ? markers bind
            ' UTENTECREAZIONE, DITTA, SESSIONE, RICERCA, PROGRAMMA, CAMPO and VALORE in that
            ' order, and MODALITA is the eighth.
            SQLTemp = SQLTemp & "?,CURRENT_TIMESTAMP,'',?,(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM st_pararicerche AS NEWK),0,'','',?,?,?,?,?,"

            'SE il parametro è di tipo stringa carica il valore colloquiale
            Dim Modalita As String = ""
            ' ModRigaParametri may arrive as a number or as text. An integer from 1 to 6 is mapped
            ' to a mode word: for example, 2 gives like and 5 gives uguale. Zero, or any other
            ' integer such as 7, leaves Modalita empty. A non-numeric value such as multi is
            ' stored as it is.
            Dim numeroParametroInt As Integer = 0
            If Integer.TryParse(ModRigaParametri, numeroParametroInt) Then
                'controllo ke caxxo di numero mi hanno mandato per il parametro
                Select Case Integer.Parse(ModRigaParametri)
                    Case 0
                        Modalita = If(Modalita, "")
                    Case 1
                        Modalita = Modalita & "daa"
                    Case 2
                        Modalita = Modalita & "like"
                    Case 3
                        Modalita = Modalita & "multi"
                    Case 4
                        Modalita = Modalita & "escludi"
                    Case 5
                        Modalita = Modalita & "uguale"
                    Case 6
                        Modalita = Modalita & "aggiungi"

                End Select
            Else
                Modalita = Modalita & ModRigaParametri
            End If

            ' This ? is MODALITA. ORDINE, DESCRIZIONE, SUBTOTALE, MODALITASUBTOTALE and CONFPIVOT
            ' are written into the text. The two strings pass through Utility.ValidateString, and
            ' Subtotale is turned into an integer by Utility.Convert_BooleanToInt.
            SQLTemp = SQLTemp & "?,"
            SQLTemp = SQLTemp & Ordine & ","
            SQLTemp = SQLTemp & "'" & Utility.ValidateString(Descrizione) & "',"
            SQLTemp = SQLTemp & Utility.Convert_BooleanToInt(Subtotale) & ","
            SQLTemp = SQLTemp & "'" & Utility.ValidateString(ModalitaSubtotale) & "',"
            SQLTemp = SQLTemp & Pivot & ")"

            myCmdPAR = New Odbc.OdbcCommand(SQLTemp, DBdata, DBdataTran)
            ' These calls must stay in the same order as the markers above, because ODBC binds by
            ' position. Null strings are replaced by empty strings.
            myCmdPAR.Parameters.AddWithValue("@UTENTECREAZIONE", If(Login.Utente, ""))
            myCmdPAR.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            myCmdPAR.Parameters.AddWithValue("@SESSIONE", If(Sessione, ""))
            myCmdPAR.Parameters.AddWithValue("@RICERCA", Integer.Parse(Ricerca))
            myCmdPAR.Parameters.AddWithValue("@PROGRAMMA", If(Applicazione, ""))
            myCmdPAR.Parameters.AddWithValue("@CAMPO", If(Campo, ""))
            myCmdPAR.Parameters.AddWithValue("@VALORE", If(Valore, ""))
            myCmdPAR.Parameters.AddWithValue("@MODALITA", Modalita)
            'inserimento riga in tabella opzioni
            If myCmdPAR.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_SalvaInTabellaDatiParametri")
            End If
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates ORDINE and DESCRIZIONE of one parameter row without a transaction, since it issues a
    ''' single statement.
    ''' </summary>
    Public Function ModificaDatoParametriStatistiche(ByVal Chiave As Integer, ByVal Ordine As Integer, ByVal Descrizione As String) As Boolean
        Dim myConn As New Odbc.OdbcConnection

        Try
            myConn.ConnectionString = Login.DBAziendaString
            myConn.Open()
            Dim resp As Boolean

            Dim myTrans As Odbc.OdbcTransaction = Nothing
            resp = ModificaDatoParametriStatistiche(myConn, myTrans, Chiave, Ordine, Descrizione)
            myConn.Close()

            Return resp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If myConn.State = ConnectionState.Open Then myConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Forwards to the worker with no transaction, for callers that own the connection.
    ''' </summary>
    Public Function ModificaDatoParametriStatistiche(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer, ByVal Ordine As Integer, ByVal Descrizione As String) As Boolean
        Try
            Return Me.ModificaDatoParametriStatistiche(DBdata, CType(Nothing, Odbc.OdbcTransaction), Chiave, Ordine, Descrizione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets ORDINE and the validated DESCRIZIONE on the row with this CHIAVE. Zero affected rows
    ''' means the key was not found and is reported as False. This update applies no DITTA filter.
    ''' The transaction is attached only when one is passed.
    ''' </summary>
    Public Function ModificaDatoParametriStatistiche(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal Ordine As Integer, ByVal Descrizione As String) As Boolean
        Try
            Dim SQLTemp As String, myCmdPAR As Odbc.OdbcCommand
            SQLTemp = "UPDATE st_pararicerche "
            SQLTemp = SQLTemp & " SET ORDINE=" & Ordine & ","
            SQLTemp = SQLTemp & " DESCRIZIONE='" & Utility.ValidateString(Descrizione) & "'"
            SQLTemp = SQLTemp & " WHERE CHIAVE=" & Chiave


            myCmdPAR = Nothing
            If DBdataTran Is Nothing Then
                myCmdPAR = New Odbc.OdbcCommand(SQLTemp, DBdata)
            Else
                myCmdPAR = New Odbc.OdbcCommand(SQLTemp, DBdata, DBdataTran)
            End If
            'inserimento update in tabella opzioni
            If myCmdPAR.ExecuteNonQuery <= 0 Then
                Throw New Exception("er_ModificaDatoParametriStatistiche")
            End If
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Changes a parameter's VALORE in its own transaction. As with the insert wrapper, the
    ''' worker's result is returned and the commit happens whatever that result is.
    ''' </summary>
    Public Function ModificaValoreParametroStatistiche(ByVal Chiave As Integer, ByVal Valore As String) As Boolean
        Dim myConn As New Odbc.OdbcConnection
        Dim myTrans As Odbc.OdbcTransaction = Nothing

        Try
            myConn.ConnectionString = Login.DBAziendaString
            myConn.Open()
            myTrans = myConn.BeginTransaction

            Dim resp As Boolean
            resp = ModificaValoreParametroStatistiche(myConn, myTrans, Chiave, Valore)

            myTrans.Commit()
            myConn.Close()

            Return resp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not (myTrans Is Nothing) Then
                myTrans.Rollback()
            End If
            Return False
        Finally
            If myConn.State = ConnectionState.Open Then myConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes the trimmed value, with Nothing treated as an empty string, to the row with this
    ''' CHIAVE. At least one changed row is required, so an unknown key returns False. The given
    ''' transaction argument is passed to the command unchecked.
    ''' </summary>
    Public Function ModificaValoreParametroStatistiche(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal Valore As String) As Boolean
        Try
            Dim SQLTemp As String, myCmdPAR As Odbc.OdbcCommand
            SQLTemp = "UPDATE st_pararicerche SET VALORE='" & Utility.ValidateString((If(Valore, "")).Trim) & "'"
            SQLTemp = SQLTemp & " WHERE CHIAVE=" & Chiave

            myCmdPAR = New Odbc.OdbcCommand(SQLTemp, DBdata, DBdataTran)
            'inserimento riga in tabella opzioni
            If myCmdPAR.ExecuteNonQuery <= 0 Then
                Throw New Exception("er_ModificaValoreParametriStatistiche")
            End If
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection without a transaction and returns the Hashtable built by the overload
    ''' that takes the open connection. Returns Nothing if opening or reading throws.
    ''' </summary>
    Public Function RecuperaParametriInTabellaStatistiche(ByVal Sessione As String, ByVal Programma As String) As Hashtable
        Dim myConn As New Odbc.OdbcConnection

        Try
            myConn.ConnectionString = Login.DBAziendaString
            myConn.Open()
            Dim resp As Hashtable

            resp = RecuperaParametriInTabellaStatistiche(myConn, Sessione, Programma)
            myConn.Close()

            Return resp

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If myConn.State = ConnectionState.Open Then myConn.Close()
        End Try
    End Function



#End Region

End Class
