' Manages spesometro extraction records, which are extractions in dt_speso and their headers in
' dt_speso_doc_head: it reads headers, inserts them and deletes extractions together with
' everything below them. Most operations come in pairs. One overload opens its own connection from
' Login.DBAziendaString, starts a transaction if it writes, calls the overload that takes a
' connection and a transaction, then commits, or rolls back on failure. The inner overloads log
' errors through Utility.LogRecord and report them as False, Nothing or -1 instead of throwing.
' Deletion runs from parent to child: extraction, then each header, then that header's detail
' rows, with the deletes applied from the children upward. Reads see only rows whose DITTA is
' empty, null or the current Login.Azienda, and whose STATO is empty or null.
Imports System.Data.Odbc
Imports System.Collections.Specialized

Partial Public Class FunzioniContabilita

#Region "Spesometro"

    ''' <summary>
    ''' Runs the validity-based deletion inside a single transaction, so all matching extractions
    ''' and their headers and rows are removed, or none are. Returns False after rolling back.
    ''' </summary>
    Public Function EliminaEstrazioneSpesometroDaValidita(ByVal ValiditaDa As Integer) As Boolean

        Dim retVal As Boolean = False

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            ' The inner overload reports failure as False instead of throwing, so this turns it
            ' into an exception that reaches the Catch and its rollback.
            If Not EliminaEstrazioneSpesometroDaValidita(DBdata, DBdataTran, ValiditaDa) Then Throw New Exception("er_EliminaEstrazioneSpesometroDaValidita_" & ValiditaDa)

            DBdataTran.Commit()
            DBdata.Close()

            retVal = True

        Catch ex As Exception

            ' Scrive l’errore
            Utility.LogRecord(ex, "PWNET")

            ' DBdataTran is still Nothing if Open or BeginTransaction failed, so a rollback is
            ' attempted only when a transaction was really started.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            retVal = False

        Finally

            ' ripulisce la memoria
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try

        ' restituisce il valore
        Return retVal

    End Function


    ''' <summary>
    ''' Finds the keys of the current company's unsent extractions whose validity range contains
    ''' ValiditaDa, then deletes each one on the caller's connection and transaction. It does not
    ''' commit or roll back; the caller must do that.
    ''' </summary>
    Public Function EliminaEstrazioneSpesometroDaValidita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ValiditaDa As Integer) As Boolean
        Try

            Dim cmd As OdbcCommand = Nothing
            Dim StringaSQL As String = "SELECT CHIAVE FROM dt_speso"
            ' The company filter also takes rows with no company. The single ? placeholder is
            ' filled by position from the parameter added below, because ODBC ignores the
            ' parameter name.
            StringaSQL &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') "

            ' Extractions already marked as sent are never selected, so they survive this
            ' deletion.
            StringaSQL &= " AND INVIATO=0"

            ' Both bounds are inclusive. For example, ValiditaDa=5 matches a row with VALIDITADA=3
            ' and VALIDITAA=8, and also one with VALIDITADA=5 and VALIDITAA=5, but not one with
            ' VALIDITAA=4.
            StringaSQL &= " AND VALIDITADA<=" & ValiditaDa & " AND VALIDITAA>=" & ValiditaDa

            ' The transaction is optional here. With Nothing the query runs on the bare
            ' connection.
            If DBdataTran IsNot Nothing Then
                cmd = New OdbcCommand(StringaSQL, DBdata, DBdataTran)
            Else
                cmd = New OdbcCommand(StringaSQL, DBdata)
            End If
            ' Concatenating "" turns a Nothing company into an empty string, so the bound value is
            ' never Nothing.
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim Da As New OdbcDataAdapter(cmd)
            Dim DT As New DataTable
            Da.Fill(DT)

            ' An empty result deletes nothing and still returns True. On the first failure the
            ' deletions already made stay pending in the caller's transaction, and the caller's
            ' rollback undoes them.
            For Each Riga In DT.Rows
                If Not EliminaEstrazioneSpesometro(DBdata, DBdataTran, Riga("CHIAVE")) Then Throw New Exception("er_EliminaEstrazioneSpesometro_" & Riga("CHIAVE"))
            Next

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, "PWNET")
            Return False

        Finally

        End Try

    End Function

    ''' <summary>
    ''' Deletes one extraction and its whole tree in its own transaction. Returns True only after
    ''' the commit.
    ''' </summary>
    Public Function EliminaEstrazioneSpesometro(ByVal KEstrazione As Integer) As Boolean

        Dim retVal As Boolean = False

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If Not EliminaEstrazioneSpesometro(DBdata, DBdataTran, KEstrazione) Then Throw New Exception("er_EliminaEstrazioneSpesometro_" & KEstrazione)

            DBdataTran.Commit()
            DBdata.Close()

            retVal = True

        Catch ex As Exception

            ' Scrive l’errore
            Utility.LogRecord(ex, "PWNET")

            ' The transaction exists only if Open and BeginTransaction both succeeded. Otherwise
            ' there is nothing to roll back.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            retVal = False

        Finally

            ' ripulisce la memoria
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try

        ' restituisce il valore
        Return retVal

    End Function

    ''' <summary>
    ''' Deletes in child-to-parent order. For each header of the extraction it deletes that header's
    ''' detail rows, then the header itself, and finally the dt_speso row whose CHIAVE equals
    ''' KEstrazione. Any step that fails throws, so the method returns False and leaves the caller's
    ''' transaction to be rolled back.
    ''' </summary>
    Public Function EliminaEstrazioneSpesometro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KEstrazione As Integer) As Boolean
        Try

            Dim RigheTestata As ArrayList = RecuperaListaTestataSpesometroDaKEstrazione(DBdata, DBdataTran, KEstrazione)
            Dim RigheDettaglio As ArrayList = Nothing

            Dim Estratto As Boolean = False

            ' A Nothing result from the header lookup, which is how that lookup reports an
            ' error, stops the deletion before the dt_speso row is removed.
            If RigheTestata Is Nothing Then Throw New Exception("er_RecuperaListaTestataSpesometroDaKEstrazione_" & KEstrazione)
            ' An extraction with no headers goes straight to deleting its dt_speso row.
            If RigheTestata IsNot Nothing AndAlso RigheTestata.Count > 0 Then

                For Each Riga1 As FunzioniContabilita.TestataSpesometro In RigheTestata
                    RigheDettaglio = RecuperaListaRigheSpesometroDaKTestata(DBdata, DBdataTran, Riga1.Chiave)
                    ' Nothing from the detail lookup means an error, not "no rows". An empty list
                    ' passes through and only the header is deleted.
                    If RigheDettaglio Is Nothing Then Throw New Exception("er_RecuperaListaRigheSpesometroDaKTestata_" & Riga1.Chiave)
                    If RigheDettaglio IsNot Nothing AndAlso RigheDettaglio.Count > 0 Then
                        For Each Riga2 As FunzioniContabilita.RigaSpesometro In RigheDettaglio
                            If Not EliminaRigaSpesometro(DBdata, DBdataTran, Riga2.Chiave) Then Throw New Exception("er_EliminaRigaSpesometro_" & Riga2.Chiave)
                        Next
                    End If
                    ' The header is removed only after all of its detail rows have been deleted
                    ' successfully.
                    If Not EliminaTestataSpesometro(DBdata, DBdataTran, Riga1.Chiave) Then Throw New Exception("er_EliminaTestataSpesometro_" & Riga1.Chiave)
                Next

            End If

            Dim whereClauses As New StringCollection
            whereClauses.Add("CHIAVE=" & KEstrazione)
            ' Only a negative result from Utility.DeleteRecord counts as failure. A result of zero
            ' passes.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_speso", whereClauses, True) < 0 Then Throw New Exception("er_DeleteRecord")

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, "PWNET")
            Return False

        Finally

        End Try

    End Function

    ''' <summary>
    ''' funzione per ottenere una struttura di dati testata spesometro a partire dalla riga corrente di un elenco di righe
    ''' </summary>
    ''' <param name="RigheDati">Enumeratore posizionato sulla riga contenente i dati di una testata spesometro</param>
    ''' <returns>struttura contenente i dati della testata</returns>
    ''' <remarks></remarks>
    Public Function RiempiStrutturaTestataSpesometro(ByVal RigheDati As IEnumerator) As FunzioniContabilita.TestataSpesometro

        ' Reads the enumerator's Current row, so the caller must already have called MoveNext. A
        ' missing column or a failed conversion into a field lands in the Catch, and the method
        ' returns Nothing.
        Try

            Dim myEle As New FunzioniContabilita.TestataSpesometro
            With myEle
                .Chiave = RigheDati.Current("CHIAVE")
                .KEstrazione = RigheDati.Current("KESTRAZIONE")
                .TipoEstr = RigheDati.Current("TIPOESTR")
                .Elemento = RigheDati.Current("ELEMENTO")
                .RagioneSociale = RigheDati.Current("RAGIONESOCIALE")
                ' Property and column names differ in places, such as CodIsoNazione from
                ' CODISONAZELE and KRapprFisc from KRAPPREFISCALE. These match the columns written
                ' by InserisciTestataSpesometro.
                .CodIsoNazione = RigheDati.Current("CODISONAZELE")
                .PartitaIva = RigheDati.Current("PARTITAIVA")
                .Persona = RigheDati.Current("PERSONA")
                .Indirizzo = RigheDati.Current("INDIRIZZO")
                .Civico = RigheDati.Current("CIVICO")
                .Localita = RigheDati.Current("LOCALITA")
                .Provincia = RigheDati.Current("PROVINCIA")
                .Cap = RigheDati.Current("CAP")
                .Nazione = RigheDati.Current("NAZIONE")
                .KRapprFisc = RigheDati.Current("KRAPPREFISCALE")
                .RFRagioneSociale = RigheDati.Current("RFRAGIONESOCIALE")
                .RFCodIsoNazione = RigheDati.Current("RFCODISONAZELE")
                .RFPartitaIva = RigheDati.Current("RFPARTITAIVA")
                .RFPersona = RigheDati.Current("RFPERSONA")

                ' PWINUSER and PWINDATE hold the user and the eight-digit date written at
                ' insertion time.
                .PwInUser = RigheDati.Current("PWINUSER")
                .PwInDate = RigheDati.Current("PWINDATE")

            End With
            Return myEle

        Catch ex As Exception

            ' Logs under the current user instead of "PWNET", unlike the write methods in this
            ' file.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' funzione per ottenere una struttura di dati testatadi spesometro a partire dalla sua CHIAVE
    ''' </summary>
    ''' <param name="Chiave">intero contenente la chiave della testata spesometro</param>
    ''' <returns>struttura contenente i dati della testata</returns>
    ''' <remarks></remarks>
    Public Function RecuperaTestataSpesometro(ByVal Chiave As Integer) As FunzioniContabilita.TestataSpesometro

        ' A read-only wrapper: it opens a private connection and passes a Nothing transaction, so
        ' the query runs without one.
        Dim DBdata As New OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim myEle As FunzioniContabilita.TestataSpesometro
            Dim DBdataTran As OdbcTransaction = Nothing

            ' The inner overload catches its own errors, so a failure shows up here as a Nothing
            ' result, not as an exception.
            myEle = RecuperaTestataSpesometro(DBdata, DBdataTran, Chiave)

            DBdata.Close()

            Return myEle

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            ' ripulisce la memoria
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try

    End Function

    ''' <summary>
    ''' funzione per ottenere una struttura di dati testata spesometro a partire dalla sua CHIAVE
    ''' </summary>
    ''' <param name="DBdata">Parametro di tipo OdbcConnection, contenente il riferimento alla connessione col database dati</param>
    ''' <param name="Chiave">intero contenente la chiave della testata spesometro</param>
    ''' <returns>struttura contenente i dati della testata</returns>
    ''' <remarks></remarks>
    Public Function RecuperaTestataSpesometro(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As FunzioniContabilita.TestataSpesometro

        ' Uses the caller's connection, which must already be open, with no transaction. The local
        ' DBdataTran exists only to fill the ByRef argument.
        Try

            Dim myEle As FunzioniContabilita.TestataSpesometro
            Dim DBdataTran As OdbcTransaction = Nothing

            myEle = RecuperaTestataSpesometro(DBdata, DBdataTran, Chiave)

            Return myEle

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' funzione per ottenere una struttura di dati testata spesometro a partire dalla sua CHIAVE
    ''' </summary>
    ''' <param name="DBdataTran">Parametro di tipo OdbcTransaction, contenente il riferimento alla transazione sul database dati</param>
    ''' <param name="DBdata">Parametro di tipo OdbcConnection, contenente il riferimento alla connessione col database dati</param>
    ''' <param name="Chiave">intero contenente la chiave della testata spesometro</param>
    ''' <returns>struttura contenente i dati della testata</returns>
    ''' <remarks></remarks>
    Public Function RecuperaTestataSpesometro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As FunzioniContabilita.TestataSpesometro

        Try

            ' Starting from a new, unfilled structure means that a key with no matching row
            ' returns that empty structure, while Nothing is kept for errors.
            Dim myEle As New FunzioniContabilita.TestataSpesometro

            Dim StringaSQL As String = "SELECT * FROM dt_speso_doc_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            ' Together with the company and STATO filters, a header that belongs to another
            ' company also yields the empty structure.
            StringaSQL &= " AND CHIAVE=" & Chiave

            ' The command is first built without a transaction and replaced when one is supplied,
            ' because a command inside a pending transaction must be enlisted in it.
            Dim cmd As New Odbc.OdbcCommand(StringaSQL, DBdata)

            If DBdataTran IsNot Nothing Then
                cmd = New OdbcCommand(StringaSQL, DBdata, DBdataTran)
            End If
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim Da As New OdbcDataAdapter(cmd)
            Dim DT As New DataTable

            Da.Fill(DT)

            Dim Righe As IEnumerator = DT.Rows.GetEnumerator
            ' If several rows matched, each one overwrites myEle and the last row read wins. If a
            ' mapping fails, myEle becomes Nothing.
            While Righe.MoveNext
                myEle = RiempiStrutturaTestataSpesometro(Righe)
            End While

            Return myEle

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' funzione per ottenere un array di struttureTestataSpesometro a partire dalla loro KEstrazione
    ''' </summary>
    ''' <param name="KEstrazione">Chiave della Estrazione dello spesometro</param>
    ''' <returns>ArrayList di strutture TestataSpesometro</returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaTestataSpesometroDaKEstrazione(ByVal KEstrazione As Integer) As ArrayList

        ' Opens a private connection and returns the header list for the extraction: an empty list
        ' when none match, and Nothing on error.
        Dim DBdata As New OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim ListaTestata As New ArrayList
            Dim DBdataTran As OdbcTransaction = Nothing

            ' The ArrayList created above is replaced by the inner result.
            ListaTestata = RecuperaListaTestataSpesometroDaKEstrazione(DBdata, DBdataTran, KEstrazione)

            DBdata.Close()

            Return ListaTestata

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally

            ' ripulisce la memoria
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try

    End Function

    ''' <summary>
    ''' funzione per ottenere un array di struttureTestataSpesometro a partire dalla loro KEstrazione
    ''' </summary>
    ''' <param name="DBdata">Parametro di tipo OdbcConnection, contenente il riferimento alla connessione col database dati</param>
    ''' <param name="KEstrazione">Chiave della estrazione dello spesometro</param>
    ''' <returns>ArrayList di strutture TestataSpesometro</returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaTestataSpesometroDaKEstrazione(ByRef DBdata As OdbcConnection, ByVal KEstrazione As Integer) As ArrayList

        ' Uses the caller's open connection without a transaction. The result keeps the inner
        ' overload's empty-versus-Nothing meaning.
        Try

            Dim ListaTestata As New ArrayList
            Dim DBdataTran As OdbcTransaction = Nothing

            ListaTestata = RecuperaListaTestataSpesometroDaKEstrazione(DBdata, DBdataTran, KEstrazione)

            Return ListaTestata

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function


    ''' <summary>
    ''' funzione per ottenere un array di struttureTestataSpesometro a partire dalla loro KEstrazione
    ''' </summary>
    ''' <param name="DBdataTran">Parametro di tipo OdbcTransaction, contenente il riferimento alla transazione sul database dati</param>
    ''' <param name="DBdata">Parametro di tipo OdbcConnection, contenente il riferimento alla connessione col database dati</param>
    ''' <param name="KEstrazione">Chiave della estrazione dello spesometro</param>
    ''' <returns>ArrayList di strutture TestataSpesometro</returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaTestataSpesometroDaKEstrazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KEstrazione As Integer) As ArrayList

        Try

            ' Returning an empty list for "no headers" and Nothing only for errors is the
            ' distinction that EliminaEstrazioneSpesometro relies on to tell failure from absence.
            Dim ListaTestata As New ArrayList

            Dim StringaSQL As String = "SELECT * FROM dt_speso_doc_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            StringaSQL &= " AND KESTRAZIONE=" & KEstrazione

            Dim cmd As New Odbc.OdbcCommand(StringaSQL, DBdata)

            If DBdataTran IsNot Nothing Then
                cmd = New OdbcCommand(StringaSQL, DBdata, DBdataTran)
            End If
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim Da As New OdbcDataAdapter(cmd)
            Dim DT As New DataTable

            Da.Fill(DT)

            Dim Righe As IEnumerator = DT.Rows.GetEnumerator
            While Righe.MoveNext
                ' A row whose mapping fails is added as a Nothing element; it does not stop the
                ' loop.
                ListaTestata.Add(RiempiStrutturaTestataSpesometro(Righe))
            End While

            Return ListaTestata

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Inserts one header in its own transaction and returns the new CHIAVE, or -1 on any failure.
    ''' </summary>
    Public Function InserisciTestataSpesometro(ByVal KEstrazione As Integer, _
                                               ByVal TipoEstrazione As FunzioniScadenziari.TipoScadenziario, _
                                               ByVal CodElemento As String, _
                                               ByVal RagioneSocEle As String, _
                                               ByVal CodIsoNazioneEle As String, _
                                               ByVal PIvaEle As String, _
                                               ByVal PersonaEle As String, _
                                               ByVal Indirizzo As String, _
                                               ByVal Civico As String, _
                                               ByVal Localita As String, _
                                               ByVal Provincia As String, _
                                               ByVal Cap As String, _
                                               ByVal Nazione As Integer, _
                                               ByVal KRapprFisc As Integer, _
                                               ByVal RFRagione As String, _
                                               ByVal RFCodIsoNazione As String, _
                                               ByVal RFPIva As String, _
                                               ByVal RFPersona As String) As Integer


        Dim retVal As Integer = -1

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            Dim K1 As Integer = InserisciTestataSpesometro(DBdata, DBdataTran, KEstrazione, TipoEstrazione, CodElemento, RagioneSocEle, CodIsoNazioneEle, PIvaEle, PersonaEle, Indirizzo, Civico, Localita, Provincia, Cap, Nazione, KRapprFisc, RFRagione, RFCodIsoNazione, RFPIva, RFPersona)
            ' Zero is also treated as failure, because the inner overload returns 0 when it cannot
            ' read back a key.
            If K1 <= 0 Then Throw New Exception("er_InserisciTestataSpesometro")

            DBdataTran.Commit()
            DBdata.Close()

            retVal = K1

        Catch ex As Exception

            ' Scrive l’errore
            Utility.LogRecord(ex, "PWNET")

            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            retVal = -1

        Finally

            ' ripulisce la memoria
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try

        ' restituisce il valore
        Return retVal

    End Function

    ''' <summary>
    ''' Inserts a header row using the caller's connection and transaction, then reads back its
    ''' generated key. Returns the key, 0 if nothing was read back, or -1 on error.
    ''' </summary>
    Public Function InserisciTestataSpesometro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KEstrazione As Integer, _
                                               ByVal TipoEstrazione As FunzioniScadenziari.TipoScadenziario, _
                                               ByVal CodElemento As String, _
                                               ByVal RagioneSocEle As String, _
                                               ByVal CodIsoNazioneEle As String, _
                                               ByVal PIvaEle As String, _
                                               ByVal PersonaEle As String, _
                                               ByVal Indirizzo As String, _
                                               ByVal Civico As String, _
                                               ByVal Localita As String, _
                                               ByVal Provincia As String, _
                                               ByVal Cap As String, _
                                               ByVal Nazione As Integer, _
                                               ByVal KRapprFisc As Integer, _
                                               ByVal RFRagione As String, _
                                               ByVal RFCodIsoNazione As String, _
                                               ByVal RFPIva As String, _
                                               ByVal RFPersona As String) As Integer
        Try

            ' Without a valid license the insert is refused before any SQL is built, and the
            ' method returns -1.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")
            Dim StringaSQL As String = ""
            Dim cmd As OdbcCommand = Nothing
            ' The column order here must match the order of the VALUES list built below, one value
            ' for each column.
            StringaSQL = "INSERT INTO dt_speso_doc_head (" & _
                         "INUSE," & _
                         "USERINUSE," & _
                         "PRGINUSE," & _
                         "PWDATA," & _
                         "PWUTENTE," & _
                         "PWPROGRAMMA," & _
                         "DITTA," & _
                         "STATO," & _
                         "CHIAVE," & _
                         "KESTRAZIONE," & _
                         "TIPOESTR," & _
                         "ELEMENTO," & _
                         "RAGIONESOCIALE," & _
                         "CODISONAZELE," & _
                         "PARTITAIVA," & _
                         "PERSONA," & _
                         "INDIRIZZO," & _
                         "CIVICO," & _
                         "LOCALITA," & _
                         "PROVINCIA," & _
                         "CAP," & _
                         "NAZIONE,"
            StringaSQL &= " KRAPPREFISCALE," & _
                          "RFRAGIONESOCIALE," & _
                          "RFCODISONAZELE," & _
                          "RFPARTITAIVA," & _
                          "RFPERSONA," & _
                          "PWINUSER," & _
                          "PWINDATE)"
            ' INUSE is 0 and PRGINUSE is empty. The three ? placeholders are USERINUSE, PWUTENTE
            ' and PWPROGRAMMA, bound in that same order by the parameters added after the
            ' statement.
            StringaSQL &= " VALUES(0,?,'',"
            StringaSQL &= "CURRENT_TIMESTAMP,?,?,"
            ' STATO is written as an empty string, so the new header passes the STATO filter of
            ' the read queries.
            StringaSQL &= "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.NomeFile) & "','',"
            ' The key is computed inside the same statement as one more than the current maximum,
            ' or 1 when the table is empty. For example, a maximum of 41 gives 42, and with no
            ' rows MAX is NULL, so COALESCE gives 1. The alias lets the subquery read the table it
            ' is inserting into.
            StringaSQL &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_speso_doc_head AS NEWK),"
            StringaSQL &= KEstrazione & ","
            ' The enumeration value is concatenated as its underlying number, unquoted.
            StringaSQL &= TipoEstrazione & ","
            StringaSQL &= "'" & Utility.ValidateString(CodElemento, TelnoVan.TelnoVan.MatchType.NomeFile) & "',"
            StringaSQL &= "'" & Utility.ValidateString(RagioneSocEle, TelnoVan.TelnoVan.MatchType.NomeFile) & "',"
            StringaSQL &= "'" & Utility.ValidateString(CodIsoNazioneEle, TelnoVan.TelnoVan.MatchType.NomeFile) & "',"
            StringaSQL &= "'" & Utility.ValidateString(PIvaEle, TelnoVan.TelnoVan.MatchType.NomeFile) & "',"
            StringaSQL &= "'" & Utility.ValidateString(PersonaEle, TelnoVan.TelnoVan.MatchType.NomeFile) & "',"
            StringaSQL &= "'" & Utility.ValidateString(Indirizzo, TelnoVan.TelnoVan.MatchType.NomeFile) & "',"
            StringaSQL &= "'" & Utility.ValidateString(Civico, TelnoVan.TelnoVan.MatchType.NomeFile) & "',"
            StringaSQL &= "'" & Utility.ValidateString(Localita, TelnoVan.TelnoVan.MatchType.NomeFile) & "',"
            StringaSQL &= "'" & Utility.ValidateString(Provincia, TelnoVan.TelnoVan.MatchType.NomeFile) & "',"
            StringaSQL &= "'" & Utility.ValidateString(Cap, TelnoVan.TelnoVan.MatchType.NomeFile) & "',"
            StringaSQL &= "'" & Utility.ValidateString(Nazione, TelnoVan.TelnoVan.MatchType.NomeFile) & "',"
            ' KRapprFisc is written as a bare number, unlike the text fields around it.
            StringaSQL &= KRapprFisc & ","
            StringaSQL &= "'" & Utility.ValidateString(RFRagione, TelnoVan.TelnoVan.MatchType.NomeFile) & "',"
            StringaSQL &= "'" & Utility.ValidateString(RFCodIsoNazione, TelnoVan.TelnoVan.MatchType.NomeFile) & "',"
            StringaSQL &= "'" & Utility.ValidateString(RFPIva, TelnoVan.TelnoVan.MatchType.NomeFile) & "',"
            StringaSQL &= "'" & Utility.ValidateString(RFPersona, TelnoVan.TelnoVan.MatchType.NomeFile) & "',"
            StringaSQL &= "'" & Utility.ValidateString(Login.Utente, TelnoVan.TelnoVan.MatchType.NomeFile) & "',"
            ' PWINDATE receives the current local date as eight unquoted digits: year, month, day.
            StringaSQL &= Date.Now.ToString("yyyyMMdd") & ")"

            ' This command always uses the given transaction. It does not fall back to the bare
            ' connection as the read methods do.
            cmd = New OdbcCommand(StringaSQL, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Any row count other than exactly one is treated as failure.
            If cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciTestataSpesometro")


            Dim ChiaveGenerata As Integer = 0
            ' The key is read back as the highest CHIAVE stamped with this session's id. The query
            ' runs in the same transaction, so the row just inserted and not yet committed is
            ' visible.
            StringaSQL = "SELECT MAX(CHIAVE) FROM dt_speso_doc_head WHERE USERINUSE=?"
            cmd = New OdbcCommand(StringaSQL, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            ' Concatenating "" turns an empty scalar into an empty string, which leaves
            ' ChiaveGenerata at 0. The wrapper then treats that 0 as failure.
            Dim ChiaveLetta As String = cmd.ExecuteScalar() & ""
            If ChiaveLetta <> "" Then ChiaveGenerata = Integer.Parse(ChiaveLetta)

            Return ChiaveGenerata

        Catch ex As Exception

            Utility.LogRecord(ex, "PWNET")
            Return -1

        Finally

        End Try

    End Function


    ''' <summary>
    ''' Deletes a single header row in its own transaction. Its detail rows are not touched here;
    ''' EliminaEstrazioneSpesometro removes them before calling the inner overload.
    ''' </summary>
    Public Function EliminaTestataSpesometro(ByVal Chiave As Integer) As Boolean

        Dim retVal As Boolean = False

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If Not EliminaTestataSpesometro(DBdata, DBdataTran, Chiave) Then Throw New Exception("er_EliminaTestataSpesometro_" & Chiave)

            DBdataTran.Commit()
            DBdata.Close()

            retVal = True

        Catch ex As Exception

            ' Scrive l’errore
            Utility.LogRecord(ex, "PWNET")

            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            retVal = False

        Finally

            ' ripulisce la memoria
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try

        ' restituisce il valore
        Return retVal

    End Function

    ''' <summary>
    ''' Deletes the header row by CHIAVE alone, with no company or STATO condition, inside the
    ''' caller's transaction.
    ''' </summary>
    Public Function EliminaTestataSpesometro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try

            Dim whereClauses As New StringCollection
            whereClauses.Add("CHIAVE=" & Chiave)
            ' As in the extraction delete, only a negative result from Utility.DeleteRecord is
            ' treated as failure.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_speso_doc_head", whereClauses, True) < 0 Then Throw New Exception("er_DeleteRecord")

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, "PWNET")
            Return False

        Finally

        End Try

    End Function

#End Region


End Class
