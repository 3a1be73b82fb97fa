' Evaluates a six-term formula whose coefficients and signs are stored per product, reads and
' writes rows of the dt_ditav table, and archives an LDDT document for a supplier. Most data
' operations come as overloads: one opens its own connection from Login (plus transactions for
' writes), and a core overload takes the caller's connection and transaction so several steps can
' share one unit of work. The core overloads catch every exception, log it through
' Utility.LogRecord and return a sentinel (Nothing, 0, -1 or False) instead of throwing. The
' wrapper overloads check that sentinel to decide between commit and rollback. Reads map each row
' through RiempiStrutturaDistribuzioneTavola, and the core update reuses the key lookup to confirm
' the row exists inside the same transaction.
Imports System.Data
Imports System.Data.Odbc
Imports System.Math
Imports PWDataDefine.DataDict
Imports System.Collections.Generic

Imports TelnoVan.TelnoVan
Imports PWDataDefine
Imports PWDataDefine.MessaggioClient
Imports System.Windows.Forms
Imports PWDataDefine.PWConstant
Imports System.IO

Imports Siberix
Imports Siberix.ReportWriter

Partial Public Class FunzioniProdotti

#Region "Variabili Globali"

#End Region 'Variabili Globali

    ''' <summary>
    ''' Effettua lo sviluppo della formula scemdo A,B,C,D,E,F per valutare numero di piegh
    ''' </summary>
    ''' <param name="DBData">Conessione al database</param>
    ''' <param name="CodiceProdotto">Codice identificativo del prodotto</param>
    ''' <param name="ValoreX">Valore della variabile X</param>
    ''' <returns>Valore risultante dalla formula di calcolo</returns>
    Public Function CalcolaValoreFormulaVelvoro(ByRef DBdata As OdbcConnection, _
                                             ByVal CodiceProdotto As String, _
                                             ByVal ValoreX As Decimal) As Decimal
        ' Any failure, including a missing formula or a term too large for Decimal, is logged and
        ' yields 0, which callers cannot tell apart from a genuine result of 0.
        Try
            Dim Risultato As Decimal = 0
            Dim A As Decimal = 0
            Dim B As Decimal = 0
            Dim C As Decimal = 0
            Dim D As Decimal = 0
            Dim E As Decimal = 0
            Dim F As Decimal = 0

            ' The coefficients and signs are read once per call through the given connection, and
            ' no transaction is passed.
            Dim Formula As FormulaVelvoro = Me.RecuperaFormulaVelvoro(DBdata, CodiceProdotto)
            ' Each term is coefficient1 * 10^coefficient2 * X^coefficient3, computed in Double by
            ' the ^ operator and then converted with CDec. Example: ValoreA1=2, ValoreA2=-1,
            ' ValoreA3=2, X=3 gives 2*0.1*9 = 1.8. A negative X with a fractional exponent gives
            ' NaN, which CDec rejects, so the catch returns 0.
            A = CDec((Formula.ValoreA1 * 10 ^ (Formula.ValoreA2)) * (ValoreX ^ Formula.ValoreA3))
            B = CDec((Formula.ValoreB1 * 10 ^ (Formula.ValoreB2)) * (ValoreX ^ Formula.ValoreB3))
            C = CDec((Formula.ValoreC1 * 10 ^ (Formula.ValoreC2)) * (ValoreX ^ Formula.ValoreC3))
            D = CDec((Formula.ValoreD1 * 10 ^ (Formula.ValoreD2)) * (ValoreX ^ Formula.ValoreD3))
            E = CDec((Formula.ValoreE1 * 10 ^ (Formula.ValoreE2)) * (ValoreX ^ Formula.ValoreE3))
            F = CDec((Formula.ValoreF1 * 10 ^ (Formula.ValoreF2)) * (ValoreX ^ Formula.ValoreF3))

            ' Each sign field belongs to the term added on its line: SegnoA to A, SegnoAB to B,
            ' and so on. Only the exact text "+" adds; any other value, including an empty string,
            ' subtracts. Example: A=1.8 with SegnoA="+" and B=0.5 with SegnoAB="-" gives 1.3
            ' before C to F.
            If Formula.SegnoA = "+" Then Risultato += A Else Risultato -= A
            If Formula.SegnoAB = "+" Then Risultato += B Else Risultato -= B
            If Formula.SegnoBC = "+" Then Risultato += C Else Risultato -= C
            If Formula.SegnoCD = "+" Then Risultato += D Else Risultato -= D
            If Formula.SegnoDE = "+" Then Risultato += E Else Risultato -= E
            If Formula.SegnoEF = "+" Then Risultato += F Else Risultato -= F

            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try

    End Function

#Region "Distribuzione Tavola"

    ''' <summary>
    ''' Precondition: the caller has already called MoveNext and it returned True, because only
    ''' Current is read here. If a column can't be converted to its field's type, the exception is
    ''' logged and Nothing is returned.
    ''' </summary>
    Public Function RiempiStrutturaDistribuzioneTavola(ByVal RigheDati As IEnumerator(Of DataRow)) As DistribuzioneTavola
        Try

            Dim DistribuzioneTavola As New DistribuzioneTavola

            DistribuzioneTavola.Chiave = RigheDati.Current("CHIAVE")
            DistribuzioneTavola.Fornitore = RigheDati.Current("FORNITORE")
            DistribuzioneTavola.Prodotto = RigheDati.Current("PRODOTTO")
            DistribuzioneTavola.EdizioneAtt = RigheDati.Current("EDIZIONEATTUALE")
            DistribuzioneTavola.EdizioneCons = RigheDati.Current("EDIZIONECONS")
            DistribuzioneTavola.DataVarEdizione = RigheDati.Current("DATAVAREDIZIONE")
            DistribuzioneTavola.DataCons = RigheDati.Current("DATACONSEDIZIONE")
            DistribuzioneTavola.Manuale = RigheDati.Current("MANUALE")
            DistribuzioneTavola.DataUltimoOrd = RigheDati.Current("DATAULTIMOORD")
            DistribuzioneTavola.Aggiornare = RigheDati.Current("AGGIORNARE")


            Return DistribuzioneTavola

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens and closes its own connection with no transaction. The Finally closes the connection
    ''' when an exception skipped the Close inside the Try.
    ''' </summary>
    Public Overloads Function RecuperaDistribuzioneTavola(ByVal Chiave As Integer) As DistribuzioneTavola

        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Risultato As DistribuzioneTavola = Me.RecuperaDistribuzioneTavola(DBData, Nothing, Chiave)

            DBData.Close()

            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Runs on the caller's open connection with no transaction.
    ''' </summary>
    Public Overloads Function RecuperaDistribuzioneTavola(ByRef DBData As OdbcConnection, _
                                                          ByVal Chiave As Integer) As DistribuzioneTavola

        Try

            Return Me.RecuperaDistribuzioneTavola(DBData, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns Nothing only when the query or mapping fails. When no row has the key, it returns an
    ''' empty structure instead, so callers test the key field, as ModificaDistribuzioneTavola does
    ''' with Chiave &lt;= 0.
    ''' </summary>
    Public Overloads Function RecuperaDistribuzioneTavola(ByRef DBData As OdbcConnection, _
                                                                   ByRef DBDataTran As OdbcTransaction, _
                                                                   ByVal Chiave As Integer) As DistribuzioneTavola

        Dim Stringadilettura As String

        Try


            'qui devi preparare la stringa di lettura
            Stringadilettura = "SELECT * FROM dt_ditav WHERE CHIAVE=" & Chiave

            ' Chiave is an Integer, so the text put into the query is only digits and an optional
            ' minus sign.
            Dim ListaDistribuzioneTavola As IEnumerator(Of DataRow) = _
                Utility.GetIEnumerator(DBData, DBDataTran, Stringadilettura)

            ' A Nothing enumerator becomes an exception so the query text is logged, and the
            ' method returns Nothing.
            If ListaDistribuzioneTavola Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Stringadilettura)

            Dim DistribuzioneTavola As New DistribuzioneTavola

            ' Each matching row overwrites the previous one, so if the key ever matched several
            ' rows, the last row read would be returned.
            Do While ListaDistribuzioneTavola.MoveNext

                'riempi la struttura e torna il risultato
                DistribuzioneTavola = RiempiStrutturaDistribuzioneTavola(ListaDistribuzioneTavola)

            Loop

            Return DistribuzioneTavola

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same connection handling as the key-based overload above, but the lookup is by supplier and
    ''' product.
    ''' </summary>
    Public Overloads Function RecuperaDistribuzioneTavola_FornitoreProdotto(ByVal Fornitore As String, _
                                                                                ByVal Prodotto As String) As DistribuzioneTavola

        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Risultato As DistribuzioneTavola = Me.RecuperaDistribuzioneTavola_FornitoreProdotto(DBData, Nothing, Fornitore, Prodotto)

            DBData.Close()

            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function

    Public Overloads Function RecuperaDistribuzioneTavola_FornitoreProdotto(ByRef DBData As OdbcConnection, _
                                                                                  ByVal Fornitore As String, _
                                                                                  ByVal Prodotto As String) As DistribuzioneTavola

        Try

            Return Me.RecuperaDistribuzioneTavola_FornitoreProdotto(DBData, Nothing, Fornitore, Prodotto)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the empty structure when no row matches and Nothing on failure, like the key-based
    ''' overload.
    ''' </summary>
    Public Overloads Function RecuperaDistribuzioneTavola_FornitoreProdotto(ByRef DBData As OdbcConnection, _
                                                                                  ByRef DBDataTran As OdbcTransaction, _
                                                                                  ByVal Fornitore As String, _
                                                                                  ByVal Prodotto As String) As DistribuzioneTavola

        Dim Stringadilettura As String

        Try


            'qui devi preparare la stringa di lettura
            Stringadilettura = "SELECT * FROM dt_ditav WHERE FORNITORE='" & (Fornitore & "").Replace("'", "''") & "' AND PRODOTTO='" & (Prodotto & "").Replace("'", "''") & "'"

            ' The query built above doubles single quotes, so a supplier A'B becomes the literal
            ' 'A''B'. Appending "" turns a Nothing argument into an empty string, so it matches
            ' rows with blank values.
            Dim ListaDistribuzioneTavola As IEnumerator(Of DataRow) = _
                Utility.GetIEnumerator(DBData, DBDataTran, Stringadilettura)

            If ListaDistribuzioneTavola Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Stringadilettura)

            Dim DistribuzioneTavola As New DistribuzioneTavola

            ' When several rows share the same supplier and product, the last one read wins.
            Do While ListaDistribuzioneTavola.MoveNext

                'riempi la struttura e torna il risultato
                DistribuzioneTavola = RiempiStrutturaDistribuzioneTavola(ListaDistribuzioneTavola)

            Loop

            Return DistribuzioneTavola

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the new key, or -1 on any failure, in which case the transaction is rolled back and
    ''' nothing is written.
    ''' </summary>
    Public Overloads Function InserisciDistribuzioneTavola(ByVal Fornitore As String, _
                                                           ByVal Prodotto As String, _
                                                           ByVal EdizioneAttuale As String, _
                                                           ByVal EdizioneConsegnata As String, _
                                                           ByVal DataVarEdizione As Integer, _
                                                           ByVal DataConsegna As Integer, _
                                                           ByVal Manuale As Boolean, _
                                                           ByVal DataUltimoOrd As Integer) As Integer


        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Dim chiave As Integer

        Try

            'apro la connessione al DB
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'apro la transazione
            DBTran = DBData.BeginTransaction()

            'inserisco
            chiave = Me.InserisciDistribuzioneTavola(DBData, DBTran, Fornitore, Prodotto, EdizioneAttuale, EdizioneConsegnata, DataVarEdizione, DataConsegna, Manuale, DataUltimoOrd)

            ' The core overload returns -1 instead of throwing, so this check is what routes a
            ' failed insert into the rollback in the catch.
            If chiave <= 0 Then Throw New Exception("Er_Insert")

            'effettua il commit della transazione
            DBTran.Commit()

            'chiudo la connessione
            DBData.Close()

            'esco con esito positivo
            Return chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBTran is still Nothing if Open or BeginTransaction failed, so rollback is attempted
            ' only once a transaction exists.
            If DBTran IsNot Nothing Then DBTran.Rollback()

            Return -1

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function
    ''' <summary>
    ''' Requires an open connection. The insert is committed only when the caller commits the
    ''' transaction. Returns the assigned key, or -1 after logging.
    ''' </summary>
    Public Overloads Function InserisciDistribuzioneTavola(ByRef DBData As OdbcConnection, _
                                                            ByRef DBDataTran As OdbcTransaction, _
                                                            ByVal Fornitore As String, _
                                                            ByVal Prodotto As String, _
                                                           ByVal EdizioneAttuale As String, _
                                                           ByVal EdizioneConsegnata As String, _
                                                           ByVal DataVarEdizione As Integer, _
                                                           ByVal DataConsegnaEdizione As Integer, _
                                                           ByVal Manuale As Boolean, _
                                                           ByVal DataUltimoOrd As Integer) As Integer

        Try

            Dim Stringa As String
            Dim Chiave As Integer = 1
            Dim ChiaveCorr As String

            ' The key is MAX(CHIAVE)+1, read within the caller's transaction: with a current
            ' maximum of 41, the new row gets 42.
            Stringa = "SELECT MAX(CHIAVE) FROM dt_ditav "
            Dim Comm0 As New OdbcCommand(Stringa, DBData, DBDataTran)
            ' On an empty table ExecuteScalar returns DBNull, which concatenates to "", so Chiave
            ' keeps its starting value of 1.
            ChiaveCorr = Comm0.ExecuteScalar & ""

            If Not ChiaveCorr.Trim = "" Then Chiave = Integer.Parse(ChiaveCorr) + 1

            ' The lock columns start as 0 and empty strings, and the audit columns take the
            ' timestamp, user, program and company from Login. STATO is written as an empty
            ' string.
            Stringa = "INSERT INTO dt_ditav (INUSE,USERINUSE,PRGINUSE" _
                & ",PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,FORNITORE,PRODOTTO,EDIZIONEATTUALE,EDIZIONECONS,DATAVAREDIZIONE,DATACONSEDIZIONE" _
                & ",MANUALE,DATAULTIMOORD,AGGIORNARE)"
            ' Supplier and product go through ValidateString with AlphaNumeric but are not
            ' trimmed, while the two edition strings are also trimmed.
            Stringa += " VALUES(0,'','',CURRENT_TIMESTAMP" _
                                                    & ",'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda _
                                                    & "','" _
                                                    & "'," & CStr(Chiave) & "," _
                                                    & "'" & Utility.ValidateString(Fornitore & "", TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "'," _
                                                    & "'" & Utility.ValidateString(Prodotto & "", TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "'," _
                                                    & "'" & Utility.ValidateString(EdizioneAttuale & "", TelnoVan.TelnoVan.MatchType.AlphaNumeric).Trim & "'," _
                                                    & "'" & Utility.ValidateString(EdizioneConsegnata & "", TelnoVan.TelnoVan.MatchType.AlphaNumeric).Trim & "'," _
                                                    & CStr(DataVarEdizione) & "," _
                                                    & CStr(DataConsegnaEdizione) & "," _
                                                    & CStr(Utility.Convert_BooleanToInt(Manuale)) & "," _
                                                    & CStr(DataUltimoOrd) & ","

            ' AGGIORNARE is 1 only when the trimmed raw editions differ: "B " against "B" gives 0,
            ' and "B" against "A" gives 1. A Nothing edition throws here, so the method returns
            ' -1.
            If EdizioneAttuale.Trim <> EdizioneConsegnata.Trim Then Stringa += "1" Else Stringa += "0"
            Stringa += ")"

            Dim Comm As New OdbcCommand(Stringa, DBData, DBDataTran)

            ' Exactly one affected row counts as success, and anything else is reported as a
            ' failure.
            If Comm.ExecuteNonQuery <> 1 Then Throw New Exception("Er_insertDistribuzioneTavola")

            'esco con esito positvo
            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1

        End Try

    End Function

    ''' <summary>
    ''' Returns True only after the core update succeeds and the transaction commits. On failure,
    ''' the transaction is rolled back and False is returned.
    ''' </summary>
    Public Overloads Function ModificaDistribuzioneTavola(ByVal Chiave As Integer, _
                                                           ByVal Fornitore As String, _
                                                           ByVal Prodotto As String, _
                                                           ByVal EdizioneAttuale As String, _
                                                           ByVal EdizioneConsegnata As String, _
                                                           ByVal DataVarEdizione As Integer, _
                                                           ByVal DataConsEdizione As Integer, _
                                                           ByVal Manuale As Boolean, _
                                                           ByVal DataUltimoOrd As Integer) As Boolean


        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try

            'apro la connessione al DB
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'apro la transazione
            DBTran = DBData.BeginTransaction()

            'Modifico
            If Me.ModificaDistribuzioneTavola(DBData, DBTran, Chiave, Fornitore, Prodotto, EdizioneAttuale, EdizioneConsegnata, DataVarEdizione, DataConsEdizione, Manuale, DataUltimoOrd) = False _
                    Then Throw New Exception("Er_Edit")

            'effettuo il commit della transazione
            DBTran.Commit()

            'chiudo la connessione 
            DBData.Close()

            'esco con esito positivo
            Return True


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBTran IsNot Nothing Then DBTran.Rollback()

            Return False

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try


    End Function

    ''' <summary>
    ''' Requires an open connection and an existing row with this key. Every column except the lock
    ''' columns and the key is rewritten, so callers must pass all values, not only the changed
    ''' ones.
    ''' </summary>
    Public Overloads Function ModificaDistribuzioneTavola(ByRef DBData As OdbcConnection, _
                                                          ByRef DBDataTran As OdbcTransaction, _
                                                          ByVal Chiave As Integer, _
                                                           ByVal Fornitore As String, _
                                                           ByVal Prodotto As String, _
                                                           ByVal EdizioneAttuale As String, _
                                                           ByVal EdizioneConsegnata As String, _
                                                           ByVal DataVarEdizione As Integer, _
                                                           ByVal DataConsEdizione As Integer, _
                                                           ByVal Manuale As Boolean, _
                                                           ByVal DataUltimoOrd As Integer) As Boolean


        Try

            ' The existence check runs inside the same transaction. If the lookup fails and
            ' returns Nothing, reading .Chiave throws, which is also caught and turns into False.
            If Me.RecuperaDistribuzioneTavola(DBData, DBDataTran, Chiave).Chiave <= 0 Then Throw New Exception("er_RecuperaDistribuzioneTavola_" & Chiave)

            Dim StringaSql As String

            ' Unlike the insert, supplier and product are trimmed here before validation.
            StringaSql = "UPDATE dt_ditav SET"

            StringaSql += " PWDATA=CURRENT_TIMESTAMP,"
            StringaSql += " PWUTENTE='" & Login.Utente & "',"
            StringaSql += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            StringaSql += " STATO='',"
            StringaSql += " DITTA='" & Login.Azienda & "',"
            StringaSql += " FORNITORE='" & Utility.ValidateString((Fornitore & "").Trim, TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "',"
            StringaSql += " PRODOTTO='" & Utility.ValidateString((Prodotto & "").Trim, TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "',"
            StringaSql += " EDIZIONEATTUALE='" & Utility.ValidateString((EdizioneAttuale & "").Trim, TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "',"
            StringaSql += " EDIZIONECONS='" & Utility.ValidateString((EdizioneConsegnata & "").Trim, TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "',"
            StringaSql += " DATAVAREDIZIONE=" & CStr(DataVarEdizione) & ","
            StringaSql += " DATACONSEDIZIONE=" & CStr(DataConsEdizione) & ","
            StringaSql += " MANUALE=" & CStr(Utility.Convert_BooleanToInt(Manuale)) & ","
            StringaSql += " DATAULTIMOORD=" & CStr(DataUltimoOrd) & ","
            ' AGGIORNARE is recomputed from the trimmed raw editions on every update, with the
            ' same rule as the insert.
            If EdizioneAttuale.Trim <> EdizioneConsegnata.Trim Then StringaSql += "AGGIORNARE=1" Else StringaSql += "AGGIORNARE=0"

            StringaSql += " WHERE CHIAVE=" & CStr(Chiave)

            Dim Comm As New OdbcCommand(StringaSql, DBData, DBDataTran)
            ' An update count other than 1 is treated as failure, and the caller's wrapper rolls
            ' back.
            If Comm.ExecuteNonQuery <> 1 Then Throw New Exception("Er_UpdateDistribuzioneTavola_" & Chiave)

            'esco con esito positivo
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

#End Region 'Distribuzione Tavola

#Region "Funzioni gestione documenti LD"

    ''' <summary>
    ''' Works on two databases, the company database and the archive database, each with its own
    ''' transaction. Returns the new document key, or 0 on failure after rolling back whichever
    ''' transactions are still open.
    ''' </summary>
    Public Overloads Function ArchiviaDocLDDT(ByVal Fornitore As String, _
                                          ByVal IndirizzoFileTemporaneo As String, _
                                          ByVal InsInAreaTransitoInvioMail As Boolean, _
                                          ByVal InsertAllegato As Boolean, ByVal OriginalUploadedFile As String) As Integer

        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Dim Chiave As Integer

        Try

            'apro la connessione al DB
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'apro la transazione
            DBTran = DBData.BeginTransaction()

            'apro la connessione al DB
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()

            'apro la transazione
            DBArchivioTran = DBArchivio.BeginTransaction()

            'inserisco
            Chiave = Me.ArchiviaDocLDDT(DBData, DBTran, DBArchivio, DBArchivioTran, _
                                        Fornitore, IndirizzoFileTemporaneo, _
                                        InsInAreaTransitoInvioMail, _
                                        InsertAllegato, OriginalUploadedFile)

            ' The core overload returns 0 instead of throwing, so this check triggers the rollback
            ' of both transactions.
            If Chiave <= 0 Then Throw New Exception("er_ArchiviaDocLDDT")

            'effettua il commit della transazione
            DBTran.Commit()
            ' Clearing the reference after the commit keeps the catch from calling Rollback on an
            ' already committed transaction if the archive commit then fails.
            DBTran = Nothing

            ' The two commits are separate, so a failure here leaves the company database changes
            ' committed while the archive changes are rolled back.
            DBArchivioTran.Commit()

            'chiudo la connessione
            DBData.Close()

            DBArchivio.Close()

            'esco con esito positivo
            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBTran IsNot Nothing Then DBTran.Rollback()

            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()

            ' Failure is reported as 0 here, not -1 as in the insert wrappers.
            Return 0

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try

    End Function

    ''' <summary>
    ''' Requires both connections open with their transactions. It saves the file, sets its search
    ''' filters, and marks a same-day predecessor obsolete. It then either queues the document for
    ''' mail or stores its send state, and returns the new key or 0.
    ''' </summary>
    Public Overloads Function ArchiviaDocLDDT(ByRef DBData As OdbcConnection, _
                                             ByRef DBDataTran As OdbcTransaction, _
                                             ByRef DBArchivio As OdbcConnection, _
                                             ByRef DBArchivioTran As OdbcTransaction, _
                                             ByVal Fornitore As String, _
                                             ByVal IndirizzoFileTemporaneo As String, _
                                             ByVal InsInAreaTransitoInvioMail As Boolean, _
                                             ByVal InsertAllegato As Boolean, _
                                             ByVal OriginalUploadedFile As String) As Integer

        Try

            Dim Documentale As New FunzioniDocumentale(Login)
            Dim Documento As FunzioniDocumentale.DocumentProperty
            Dim Eliminato As Boolean = False
            Dim Versione As Integer
            Dim NomeFile As String
            Dim Chiave As Integer
            Dim Estensione As String
            Dim Note As String

            'Determina se esiste un documento obsoleto presente nella data odierna
            Documento = Documentale.RecuperaDocumentoDaRiferimenti(DBData, DBDataTran, Fornitore, "LDDT", Fornitore & "_" & Date.Now.ToString("yyMMdd"), "LDDT", "")

            'determina se il documento è stato inserito con il menù Documenti se si lo cancello
            If Documento.Codice > 0 AndAlso Documento.Versione = -1 Then
                ' The earlier lookup only searches references built from the supplier and today's
                ' date in yyMMdd form. A match whose Versione is -1 is deleted before the new file
                ' is saved.
                Eliminato = Documentale.EliminaFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, Documento)
            End If

            ' The version follows the matched document: an existing version 2 gives 3. A deleted
            ' version -1 gives 0, and with no match the version is 0.
            Versione = 0
            If Documento.Codice > 0 Then Versione = Documento.Versione + 1

            NomeFile = ""
            Estensione = ""

            'Componi il nome del file con la versione
            NomeFile = "LDDT" & "_" & Fornitore
            ' A version suffix is added only above 0: supplier F gives LDDT_F for version 0 and
            ' LDDT_F_3 for version 3.
            If Versione > 0 Then
                NomeFile += "_" & Versione
            End If

            If InsertAllegato AndAlso OriginalUploadedFile <> "" Then

                ' The extension is the text after the last dot: "disegno.dwg" gives "dwg". With no
                ' dot, LastIndexOf returns -1, so the whole name becomes the extension, and
                ' "README" gives "README".
                Estensione = OriginalUploadedFile.Substring(OriginalUploadedFile.LastIndexOf(".") + 1, OriginalUploadedFile.Length - OriginalUploadedFile.LastIndexOf(".") - 1)
                NomeFile &= "." & Estensione
            Else
                ' Without an uploaded attachment, the document is stored as a PDF.
                Estensione = "pdf"
                NomeFile += ".pdf"
            End If

            Note = ""
            ' The Italian note is used when the language is "IT" in any letter case or is blank.
            ' Any other value gets the English note.
            If (Login.Lingua & "").ToUpper = "IT" OrElse (Login.Lingua & "").Trim = "" Then
                Note &= "Aggiornamento disegni tecnici: fornitore " & Fornitore & " del " & Date.Now.Date.ToString("dd/MM/yyyy")
            Else
                Note &= "Update technical drawing: Supplier" & Fornitore & " date " & Date.Now.Date.ToString("dd/MM/yyyy")
            End If

            ' The reference passed here uses the same supplier and yyMMdd pattern as the lookup
            ' above, so a later call on the same day finds this document and creates the next
            ' version.
            Chiave = Documentale.SalvaFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, _
                                     Utility.ValidateString(NomeFile, TelnoVan.TelnoVan.MatchType.AlphaNumericExt), _
                                          IndirizzoFileTemporaneo, 0, Note, "LDDT", Fornitore & "_" & Date.Now.ToString("yyMMdd"), _
                                         "LDDT", Fornitore, Login.Utente, Versione, Estensione, _
                                          Date.Now.ToString("yyyyMMdd"), FunzioniDocumentale.TipoPercorso.PWArchivio, 0, Fornitore, 0)

            ' A non-positive key from SalvaFile aborts, and the caller then rolls back both
            ' databases.
            If Chiave <= 0 Then Throw New Exception("er_SalvaFile")

            ' The search filters are set only from the supplier, and every other filter is left
            ' empty or zero.
            If Not Documentale.SettaFiltriRicercaDocumento(DBData, DBDataTran, Chiave, Fornitore & "", "", 0, "", "", "", "", "", "", "", "", "", "", 0, "", 0, Nothing) _
                Then Throw New Exception("er_SettaFiltriRicercaDocumento")

            'Imposta lo stato documento precedente come obsolto perchè sostituito sulla scheda Documentale
            If Documento.Codice > 0 AndAlso Not Documentale.SettaObsoletoXNewDoc(DBData, DBDataTran, Documento.Codice, Chiave) Then _
                Throw New Exception("er_SettaObsoletoXNewDoc")

            ' Versione is at least 0 at this point, so whenever the document is not queued for
            ' mail its send state is computed and stored.
            If InsInAreaTransitoInvioMail Then

                Dim Funzioni As New FunzioniInvioDocumenti(Login)

                'Inserisce il documento in DocumentiInAreaDiTransito 
                If Not Funzioni.InserisciInDocumentiInAreaDiTransito(DBData, DBDataTran, Chiave) Then Throw New Exception("er_InserisciInDocumentiInAreaDiTransito")

            ElseIf Versione > -1 Then

                ' The send state is computed from the newly saved document and written back to it
                ' in the same transaction.
                Dim StatoInvioCorrente As FunzioniDocumentale.StatoInvioDocumento = Documentale.CalcolaStatoInvioDocumento(DBData, DBDataTran, Chiave)

                If Not Documentale.SettaStatoInvioDocumento(DBData, DBDataTran, Chiave, StatoInvioCorrente) Then Throw New Exception("er_SettaStatoInvioDocumento")

            End If

            'esce con esito positivo
            Return Chiave

        Catch ex As Exception
            ' Any failing step makes the method return 0, and the earlier steps stay uncommitted
            ' until the caller decides.
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try

    End Function

#End Region 'Funzioni gestione documenti LD

End Class
