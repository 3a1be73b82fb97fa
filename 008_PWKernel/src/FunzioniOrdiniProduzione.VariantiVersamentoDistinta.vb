' Reads, inserts and deletes rows of dt_ordprz_vers_variant, and reads and inserts rows of
' dt_ordprz_dis, over ODBC. Each operation is a chain of overloads. The outermost opens a
' connection from Login.DBAziendaString and, for writes, a transaction that it commits or rolls
' back. Some chains add a middle overload that supplies a Nothing transaction. The innermost
' overload takes both connection and transaction and runs the SQL, so a caller already holding a
' transaction can group several calls in it. Readers fill a DataTable and pass each row's
' enumerator to a RiempiStruttura mapper, and every method logs exceptions through
' Utility.LogRecord and reports failure by its return value instead of throwing.
Option Explicit On
Imports System.Collections.Generic
Imports System.Linq
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports System.IO
Imports TelnoVan.TelnoVan
Imports System.Web
Imports Ionic.Zip
Imports System.Data
Imports System.Math
Imports PWPasswordManager

Partial Public Class FunzioniOrdiniProduzione

    'ATTENZIONE!!! In tutto questo file si è scelto di convalidare tutti i valori di stringa che andranno a costituire una stringa di connessione
    'at fine di impedire possibili sql injections (in caso di aggiunta/modifica/rimozione verificare sempre la convalida delle stringhe!!!)

#Region " Varianti versamenti produzione"

    ' Varianti versamento del prodotto
    Public Function RecuperaVarianteVersProduzione(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As VarianteVersProduzione
        ' Passes a Nothing transaction so the innermost overload builds a plain command. The
        ' caller owns DBdata: it must already be open, and this overload neither opens nor closes
        ' it.
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Return RecuperaVarianteVersProduzione(DBdata, DBdataTran, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaVarianteVersProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As VarianteVersProduzione
        Dim Stringa As String
        ' Result starts as an empty object and each row read overwrites it. With no matching row
        ' the caller gets a blank VarianteVersProduzione rather than Nothing, and if several rows
        ' matched, the last one read would win. Nothing is returned only after a logged error.
        Dim Result As New VarianteVersProduzione
        Try
            'definizione stringa di ricerca
            Stringa = "SELECT * FROM dt_ordprz_vers_variant WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVE=" & Chiave
            'parte principale
            Dim Data As OdbcCommand = Nothing
            ' The command joins the caller's transaction only when one is given. On a connection
            ' with a pending local transaction, a command not enlisted in it cannot run. Chiave is
            ' an Integer, so only digits and a sign are concatenated into the SQL.
            If DBdataTran IsNot Nothing Then Data = New OdbcCommand(Stringa, DBdata, DBdataTran) Else Data = New OdbcCommand(Stringa, DBdata)
            ' ODBC binds ? placeholders by position, so this single parameter fills DITTA=?.
            ' Appending "" turns a Nothing company into an empty string. Rows whose DITTA is null
            ' or empty match for every company.
            Data.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim DataA As New OdbcDataAdapter(Data)
            Dim rec As New DataTable
            DataA.Fill(rec)
            Dim rec_enum As IEnumerator(Of DataRow) = rec.Rows.GetEnumerator()
            While rec_enum.MoveNext
                Result = RiempiStrutturaVarianteVersProduzione(rec_enum)
            End While
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection for one lookup. The Finally closes it whether the delegated call
    ''' succeeds or Open itself fails, and a failure returns Nothing.
    ''' </summary>
    Public Function RecuperaVariantiVersProd(ByVal KVers As Integer) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing
            Return RecuperaVariantiVersProd(DBdata, DBdataTran, KVers)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaVariantiVersProd(ByRef DBdata As OdbcConnection, ByVal KVers As Integer) As ArrayList
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Return RecuperaVariantiVersProd(DBdata, DBdataTran, KVers)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns only active variants (STATO null or empty) of the deposit KVERS, one mapped object
    ''' per row, in the order the database returns them. An empty list means nothing matched.
    ''' Nothing means an error was logged.
    ''' </summary>
    Public Function RecuperaVariantiVersProd(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KVers As Integer) As ArrayList
        Try
            Dim Result As New ArrayList
            'definizione stringa di ricerca
            Dim Stringa As String = "SELECT * FROM dt_ordprz_vers_variant WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            Stringa = Stringa & " AND KVERS=" & KVers
            'parte principale
            Dim Data As OdbcCommand = Nothing
            ' Same transaction enlistment rule as the single-row lookup. KVers is an Integer, so
            ' it can be concatenated directly.
            If DBdataTran IsNot Nothing Then Data = New OdbcCommand(Stringa, DBdata, DBdataTran) Else Data = New OdbcCommand(Stringa, DBdata)
            Data.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim DataA As New OdbcDataAdapter(Data)
            Dim rec As New DataTable
            DataA.Fill(rec)
            Dim rec_enum As IEnumerator(Of DataRow) = rec.Rows.GetEnumerator()
            While rec_enum.MoveNext
                Result.Add(RiempiStrutturaVarianteVersProduzione(rec_enum))
            End While
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection so every nested lookup runs on the same connection, then closes it
    ''' in Finally.
    ''' </summary>
    Public Function RecuperaVariantiVersProdDaRilevazione(ByVal KRilevazione As Integer) As Hashtable
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing
            Return RecuperaVariantiVersProdDaRilevazione(DBdata, DBdataTran, KRilevazione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function


    Public Function RecuperaVariantiVersProdDaRilevazione(ByRef DBdata As OdbcConnection, ByVal KRilevazione As Integer) As Hashtable
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Return RecuperaVariantiVersProdDaRilevazione(DBdata, DBdataTran, KRilevazione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Builds a Hashtable that maps each deposit key, returned by RecuperaVersamentiRilevazioneOre
    ''' for the recording KRilevazione, to that deposit's active variant list. Example: deposits 10
    ''' and 11 give {10 → variants of 10, 11 → variants of 11}. A failed nested lookup stores
    ''' Nothing as that entry's value. A repeated deposit key makes Hashtable.Add throw, and the
    ''' whole call then returns Nothing.
    ''' </summary>
    Public Function RecuperaVariantiVersProdDaRilevazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KRilevazione As Integer) As Hashtable
        Try
            Dim Result As New Hashtable
            Dim versamenti As ArrayList = RecuperaVersamentiRilevazioneOre(DBdata, DBdataTran, KRilevazione)
            ' A Nothing or empty deposit list yields an empty Hashtable, not Nothing, so callers
            ' can tell "no deposits" from an error.
            If Not versamenti Is Nothing AndAlso versamenti.Count > 0 Then
                For Each v As VersamentoProduzione In versamenti
                    Result.Add(v.Chiave, RecuperaVariantiVersProd(DBdata, DBdataTran, v.Chiave))
                Next
            End If
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Transactional entry point: opens a connection, starts a transaction, inserts one variant,
    ''' and returns its new key or -1.
    ''' </summary>
    Public Function InserisciVarianteVersDiProduzione(ByVal ChiaveOrdine As String, ByVal KVers As String,
                                                      ByVal Variante As String, ByVal Quantita As Double, ByVal QtaScarti As Decimal) As Integer
        'gestione della transazione qui
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The transaction covers both the INSERT and the key read-back in the inner overload,
            ' so the read-back sees the uncommitted row.
            DBDataTran = DBData.BeginTransaction()
            Dim KeyVarianteVers As Integer = InserisciVarianteVersDiProduzione(DBData, DBDataTran, ChiaveOrdine, KVers, Variante, Quantita, QtaScarti)
            ' The inner overload signals failure by returning -1 or 0 instead of throwing. A
            ' non-positive key is turned into an exception here so control reaches the rollback.
            If KeyVarianteVers <= 0 Then Throw New Exception("er_InserisciVarianteVersDiProduzione")
            DBDataTran.Commit()
            DBData.Close()
            Return KeyVarianteVers
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The guard matters because a failure in Open leaves DBDataTran as Nothing.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one variant row inside the caller's transaction and returns its key, 0 if the
    ''' read-back finds none, or -1 on error. It never commits or rolls back; the transaction owner
    ''' decides that.
    ''' </summary>
    Public Function InserisciVarianteVersDiProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As String, ByVal KVers As String,
                                                      ByVal Variante As String, ByVal Quantita As Double, ByVal QtaScarti As Decimal) As Integer
        Try
            'costruzione della stringa di inserimento
            Dim Insert As String = "INSERT INTO dt_ordprz_vers_variant (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
            Insert = Insert & "KVERS,KORDINE,VARIANTE,QUANTITA,QUANTITASCARTI)"
            ' The three ? placeholders are USERINUSE, PWUTENTE and PWPROGRAMMA, in that order. The
            ' parameters added below must keep that order because ODBC binds by position. INUSE is
            ' written as 0 and PRGINUSE as empty.
            Insert = Insert & " VALUES(0,?,'',"
            Insert = Insert & "CURRENT_TIMESTAMP,?,?,"
            ' The company code goes in as a validated literal, not as a parameter, so it adds no
            ' placeholder to the positional list.
            Insert = Insert & "'" & Utility.ValidateString(Login.Azienda, MatchType.SqlString) & "','',"
            ' The key is computed inside the INSERT as the highest CHIAVE plus one, or 1 when the
            ' table is empty, because MAX over no rows is NULL and COALESCE replaces it.
            Insert = Insert & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ordprz_vers_variant AS NEWK)," 'calcolo chiave
            ' KVers and ChiaveOrdine arrive as strings. Integer.Parse throws on non-numeric text,
            ' which ends in the catch with -1, so only a number reaches the SQL.
            Insert = Insert & Integer.Parse(KVers) & ","
            Insert = Insert & Integer.Parse(ChiaveOrdine) & ","
            Insert = Insert & "'" & Utility.ValidateString(Variante, MatchType.SqlString) & "',"
            ' Both quantities are rounded to six decimals, and a comma decimal separator from the
            ' current culture becomes a dot so the literal is valid SQL. Example: 2.1234567 rounds
            ' to 2.123457, prints as "2,123457" under an Italian culture, and is sent as 2.123457.
            Insert = Insert & System.Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            Insert = Insert & System.Math.Round(QtaScarti, 6).ToString.Replace(",", ".") & ")"
            'inserimento dell'anagrafica riga
            Dim Cmd As New OdbcCommand(Insert, DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
            Cmd.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            Cmd.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Exactly one affected row counts as success. Any other count is raised and ends in
            ' -1.
            If Cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciVarianteVersDiProduzione")
            'mi recupero la piu' alta che soddisfa il filtro (nel caso del seriale e un unico inserimento e' quella appena inserita)
            Dim KeyID As Integer = 0
            ' The new key is read back as the highest CHIAVE stamped with this session's id.
            ' Within the same transaction, after a single insert, that is the row just added.
            Insert = "SELECT MAX(CHIAVE) FROM dt_ordprz_vers_variant WHERE USERINUSE=?"
            Cmd = New OdbcCommand(Insert, DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
            ' Concatenating with "" yields an empty string when no value comes back. KeyID then
            ' stays 0, which the transactional wrapper treats as failure.
            Dim ChiaveS As String = Cmd.ExecuteScalar & ""
            If ChiaveS <> "" Then KeyID = Integer.Parse(ChiaveS)
            Return KeyID
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Transactional entry point for deleting one variant by key. It returns True only after the
    ''' delete is committed.
    ''' </summary>
    Public Function EliminaVarianteVersDiProduzione(ByVal Chiave As Integer) As Boolean
        'gestione della transazione qui
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            ' The inner overload returns False instead of throwing, so False is turned into an
            ' exception here to reach the rollback.
            If Not EliminaVarianteVersDiProduzione(DBData, DBDataTran, Chiave) Then Throw New Exception("er_EliminaVarianteVersDiProduzione_" & Chiave)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes one variant inside the caller's transaction. Committing or rolling back is left to
    ''' whoever owns DBdataTran.
    ''' </summary>
    Public Function EliminaVarianteVersDiProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                    ByVal Chiave As Integer) As Boolean
        Try
            Dim CollCampiKey As New StringCollection
            ' The key condition is handed to Utility.DeleteRecord as "CHIAVE=" text. Chiave is an
            ' Integer, so only digits and a sign form it.
            CollCampiKey.Add("CHIAVE=" & Chiave)
            'effettua la cancellazione
            If Not Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordprz_vers_variant", CollCampiKey, True) = 1 Then Throw New Exception("er_EliminaVarianteVersDiProduzione_" & Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region " Distinte Ordine "

    ''' <summary>
    ''' Copies the current row's columns into a new DistintaOrdine. Values are assigned directly, so
    ''' a null in a column whose target property cannot take DBNull raises a cast error. The mapper
    ''' then returns Nothing, and the list readers add that Nothing to their lists as is.
    ''' </summary>
    Private Function RiempiStrutturaDistintaOrdine(ByVal RigheDati As IEnumerator(Of DataRow)) As DistintaOrdine
        Try
            Dim tmp As New DistintaOrdine
            tmp.Chiave = RigheDati.Current("CHIAVE")
            tmp.ChiaveOrdine = RigheDati.Current("CHIAVEORDINE")
            tmp.CodiceAssieme = RigheDati.Current("CODICEASSIEME")
            tmp.Sequenza = RigheDati.Current("SEQUENZA")
            tmp.CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
            tmp.DescrizioneProdotto = RigheDati.Current("DESCRIZIONEPRODOTTO")
            tmp.Magazzino = RigheDati.Current("MAGAZZINO")
            tmp.LineaProduzione = RigheDati.Current("LINEAPRODUZIONE")
            tmp.Avanzamento = RigheDati.Current("AVANZAMENTO")
            tmp.DataInizioOrdine = RigheDati.Current("DATAINIZIOORDINE")
            tmp.DataScadenzaImpegno = RigheDati.Current("DATASCADENZAIMPEGNO")
            tmp.Coefficiente = RigheDati.Current("COEFFICIENTE")
            tmp.UnitaMisura = RigheDati.Current("UM")
            tmp.Quantita = RigheDati.Current("QUANTITA")
            tmp.QuantitaPrelevata = RigheDati.Current("QUANTITAPRELEVATA")
            tmp.QuantitaImpegnata = RigheDati.Current("QUANTITAIMPEGNATA")
            tmp.QuantitaScarti = RigheDati.Current("QUANTITASCARTI")
            tmp.Produttore = RigheDati.Current("PRODUTTORE")
            tmp.AnnoScadenza = RigheDati.Current("ANNOSCADENZA")
            tmp.SettimanaScadenza = RigheDati.Current("SETTIMANASCADENZA")
            tmp.FaseProduzioneAssociata = RigheDati.Current("FASEPRODUZIONEASSOCIATA")
            tmp.Recupero = RigheDati.Current("RECUPERO")
            ' SALDARIGADISTINTA is parsed only when it holds non-blank text, so a null or blank
            ' value leaves the property at its default. Text other than True or False, in any
            ' letter case, makes Boolean.Parse throw, and the whole row then maps to Nothing.
            If (RigheDati.Current("SALDARIGADISTINTA") & "").Trim <> "" Then
                tmp.SaldaRigaDistinta = Boolean.Parse(RigheDati.Current("SALDARIGADISTINTA"))
            End If
            tmp.AvanzPrelievo = RigheDati.Current("AVANZPRELIEVO")
            tmp.ChiaveDettaglioRigaCommessa = RigheDati.Current("CHIAVEDETTAGLIORIGACOMMESSA")
            Return tmp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera la distinta dell'ordine produzione
    ''' </summary>
    ''' <param name="Chiave">Chiave della distinta</param>
    Public Function RecuperaDistinta(ByVal Chiave As Integer) As DistintaOrdine
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The connection is closed on the success path before returning. The Finally closes it
            ' when an exception skipped this line.
            Dim tmp As DistintaOrdine = RecuperaDistinta(DBdata, Chiave)
            DBdata.Close()
            Return tmp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaDistinta(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As DistintaOrdine
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            ' Supplies a Nothing transaction; the caller keeps ownership of the open connection.
            Return RecuperaDistinta(DBdata, DBdataTran, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Looks up one distinta row by CHIAVE alone, with no DITTA condition. As in the variant
    ''' lookup, a missing key returns an empty DistintaOrdine, several rows leave the last one read,
    ''' and Nothing signals a logged error.
    ''' </summary>
    Public Function RecuperaDistinta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                     ByVal Chiave As Integer) As DistintaOrdine
        Dim Stringa As String
        Dim Result As New DistintaOrdine
        Try
            'definizione stringa di ricerca
            Stringa = "SELECT * FROM dt_ordprz_dis WHERE CHIAVE=" & Chiave
            'parte principale
            Dim Data As OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then Data = New OdbcCommand(Stringa, DBdata, DBdataTran) Else Data = New OdbcCommand(Stringa, DBdata)
            Dim DataA As New OdbcDataAdapter(Data)
            Dim rec As New DataTable
            DataA.Fill(rec)
            Dim rec_enum As IEnumerator(Of DataRow) = rec.Rows.GetEnumerator()
            While rec_enum.MoveNext
                Result = RiempiStrutturaDistintaOrdine(rec_enum)
            End While
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and passes a Nothing literal as the transaction argument straight
    ''' to the innermost overload.
    ''' </summary>
    Public Function RecuperaDistinteOrdine(ByVal ChiaveOrdine As Integer, Optional ByVal FiltraCodProd As String = "") As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim tmp As ArrayList = RecuperaDistinteOrdine(DBdata, Nothing, ChiaveOrdine, FiltraCodProd)
            DBdata.Close()
            Return tmp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaDistinteOrdine(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdine As Integer,
                                           Optional ByVal FiltraCodProd As String = "") As ArrayList
        Try
            Dim DbDataTran As OdbcTransaction = Nothing
            Return RecuperaDistinteOrdine(DBdata, DbDataTran, ChiaveOrdine, FiltraCodProd)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every distinta row of one production order, one mapped object per row. An empty list
    ''' means no rows matched; Nothing means a logged error.
    ''' </summary>
    Public Function RecuperaDistinteOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                           ByVal ChiaveOrdine As Integer, Optional ByVal FiltraCodProd As String = "") As ArrayList
        Dim Stringa As String
        Dim Result As New ArrayList
        Try
            'definizione stringa di ricerca
            Stringa = "SELECT * FROM dt_ordprz_dis WHERE CHIAVEORDINE=" & ChiaveOrdine
            ' A blank or whitespace-only FiltraCodProd adds no condition, so all rows of the order
            ' come back. Otherwise the product code must match the validated text exactly.
            If FiltraCodProd.Trim <> "" Then
                Stringa = Stringa & " AND CODICEPRODOTTO='" & Utility.ValidateString(FiltraCodProd & "", MatchType.SqlString) & "'"
            End If
            'parte principale
            Dim Data As OdbcCommand = Nothing
            ' Same transaction enlistment rule as the other readers. ChiaveOrdine is an Integer,
            ' so it is concatenated directly.
            If DBdataTran IsNot Nothing Then Data = New OdbcCommand(Stringa, DBdata, DBdataTran) Else Data = New OdbcCommand(Stringa, DBdata)
            Dim DataA As New OdbcDataAdapter(Data)
            Dim rec As New DataTable
            DataA.Fill(rec)
            Dim rec_enum As IEnumerator(Of DataRow) = rec.Rows.GetEnumerator()
            While rec_enum.MoveNext
                Result.Add(RiempiStrutturaDistintaOrdine(rec_enum))
            End While
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection and a transaction, and delegates the insert of one distinta component to
    ''' the overload that takes them. It commits only when that overload returns a positive key;
    ''' otherwise it rolls back and returns -1.
    ''' </summary>
    Public Function InserisciComponenteDistitaOrdineProd(ByVal ChiaveOrdine As Integer, ByVal CodiceAssieme As String, ByVal Sequenza As Integer,
                                                         ByVal CodiceProdotto As String, ByVal DescrizioneProdotto As String, ByVal Magazzino As String,
                                                         ByVal LineaProduzione As String, ByVal Avanzamento As String, ByVal DataInizioOrdine As Integer,
                                                         ByVal DataScadenzaImpegno As Integer, ByVal Coefficiente As Decimal, ByVal UnitaMisura As String,
                                                         ByVal Quantita As Decimal, ByVal QuantitaPrelevata As Decimal, ByVal QuantitaScarti As Decimal,
                                                         ByVal Produttore As String, ByVal AnnoScadenza As Integer, ByVal SettimanaScadenza As Integer,
                                                         ByVal FaseProduzioneAssociata As String, ByVal Recupero As Boolean,
                                                         ByVal ChiaveDettaglioRigaCommessa As Integer) As Integer 'gestione della transazione qui
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            Dim ChiaveDis As Integer = InserisciComponenteDistitaOrdineProd(DBData, DBDataTran, ChiaveOrdine, CodiceAssieme, Sequenza,
                                                                            CodiceProdotto, DescrizioneProdotto, Magazzino,
                                                                            LineaProduzione, Avanzamento, DataInizioOrdine,
                                                                            DataScadenzaImpegno, Coefficiente, UnitaMisura,
                                                                            Quantita, QuantitaPrelevata, QuantitaScarti, Produttore, AnnoScadenza,
                                                                            SettimanaScadenza, FaseProduzioneAssociata, Recupero, ChiaveDettaglioRigaCommessa)
            ' A non-positive key from the inner overload is raised here so the catch runs the
            ' rollback instead of the commit.
            If ChiaveDis <= 0 Then Throw New Exception("er_InserisciComponenteDistitaOrdineProd")
            DBDataTran.Commit()
            DBData.Close()
            Return ChiaveDis
        Catch ex As Exception
            ' The rollback is guarded because a failure in Open or BeginTransaction leaves
            ' DBDataTran as Nothing.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

#End Region

End Class
