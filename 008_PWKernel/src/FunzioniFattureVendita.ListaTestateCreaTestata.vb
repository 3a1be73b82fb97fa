' Reads sales invoice headers from an ODBC database and creates new ones inside a transaction.
' Each operation has three overloads. One opens its own connection from Login.DBAziendaString, one
' takes an open connection, and one also takes an optional transaction and does the real work. The
' outer two delegate inward, log any exception and return Nothing (or -1). The query methods build
' SQL, bind key lists through ChiaviDaLista, SegnapostoChiavi and AggiungiParametriChiavi, fill a
' DataTable and map rows with RiempiStrutturaTestataFatturaVendita. Header creation reads from one
' connection and writes through a second, transactional one that the outermost overload commits
' only for a positive id.
Imports System.Data.Odbc
Imports System.Globalization
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniDocumentale
Imports PWKernel.FunzioniFatture
Imports PWKernel.FunzioniResoconteVendita

Partial Public Class FunzioniFattureVendita


#Region " METODI PER LE FATTURE "

    ''' <summary>
    ''' Outermost overload: owns the connection for the whole call and runs the query without a
    ''' transaction. Any failure is logged and reported as Nothing.
    ''' </summary>
    Function RecuperaListaTestataFattVenDaListaChiavi(ByVal ListaChiavi As String) As ArrayList

        Dim db As New Odbc.OdbcConnection

        Try

            db.ConnectionString = Login.DBAziendaString
            db.Open()

            Dim DBdataTran As OdbcTransaction = Nothing

            ' A Nothing transaction makes the core overload build its command without a
            ' transaction.
            Dim Lista As ArrayList = RecuperaListaTestataFattVenDaListaChiavi(db, DBdataTran, ListaChiavi)

            db.Close()

            Return Lista

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)
            Return Nothing

        Finally

            ' Reached on the error path too, so the connection is closed even when the query
            ' throws before the explicit Close.
            If db.State <> ConnectionState.Closed Then
                db.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Lets a caller reuse an open connection without a transaction. The caller keeps ownership and
    ''' this method never closes it.
    ''' </summary>
    Function RecuperaListaTestataFattVenDaListaChiavi(ByRef DBdata As OdbcConnection, ByVal ListaChiavi As String) As ArrayList

        Try

            Return RecuperaListaTestataFattVenDaListaChiavi(DBdata, Nothing, ListaChiavi)

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Core lookup by a comma-separated key string. An empty key list gives an empty ArrayList,
    ''' while any failure gives Nothing, so callers can tell "no match" from "error". Example: "12,
    ''' 7,,30" becomes keys 12, 7, 30, then "CHIAVE IN(?,?,?)" with three bound values, with results
    ''' ordered by NUMEROFATTURA.
    ''' </summary>
    Function RecuperaListaTestataFattVenDaListaChiavi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ListaChiavi As String) As ArrayList

        Try

            Dim Ris As New ArrayList()

            Dim sSQL As String

            ' A non-numeric entry such as "12,a" makes Integer.Parse throw. The catch below logs
            ' it and the method returns Nothing.
            Dim Chiavi As List(Of Integer) = ChiaviDaLista(ListaChiavi)

            ' Returning early avoids sending "IN()" with no placeholders to the database.
            If Chiavi.Count = 0 Then
                Return Ris
            End If

            sSQL = "SELECT * FROM dt_fatven_head WHERE CHIAVE IN(" & SegnapostoChiavi(Chiavi) & ")"

            ' ORDER BY NUMEROFATTURA.
            sSQL &= " ORDER BY NUMEROFATTURA"

            Dim InstCom As OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                InstCom = New OdbcCommand(sSQL, DBdata)
            Else
                InstCom = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If

            ' ODBC binds "?" markers by position, so the values are added in the same order as the
            ' placeholders generated above.
            AggiungiParametriChiavi(InstCom, Chiavi)

            Dim DataDatIn As New OdbcDataAdapter(InstCom)
            Dim rec As New DataTable

            DataDatIn.Fill(rec)
            ' The enumerator itself, positioned on the current DataRow, is what gets handed to the
            ' row mapper on each pass.
            Dim [Enum] As IEnumerator = rec.Rows.GetEnumerator()

            While ([Enum].MoveNext())

                Ris.Add(RiempiStrutturaTestataFatturaVendita([Enum]))
            End While

            Return Ris

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Turns a comma-separated string into integers. Appending "" lets a Nothing argument split as
    ''' an empty string. RemoveEmptyEntries drops ",," but keeps blank pieces, which the Trim test
    ''' then skips. Example: " 5 , ,9" splits into " 5 ", " " and "9" and yields [5, 9]. Duplicates
    ''' are kept, and a leading sign such as "-4" is accepted under NumberStyles.Integer with the
    ''' invariant culture.
    ''' </summary>
    Private Function ChiaviDaLista(ByVal ListaChiavi As String) As List(Of Integer)
        Dim Chiavi As New List(Of Integer)
        For Each Voce As String In (ListaChiavi & "").Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            If Voce.Trim <> "" Then
                Chiavi.Add(Integer.Parse(Voce.Trim, NumberStyles.Integer, CultureInfo.InvariantCulture))
            End If
        Next
        Return Chiavi
    End Function

    ''' <summary>
    ''' Builds one "?" per key joined by commas. Three keys give "?,?,?", and an empty list gives
    ''' "".
    ''' </summary>
    Private Function SegnapostoChiavi(ByVal Chiavi As List(Of Integer)) As String
        Return String.Join(",", Chiavi.ConvertAll(Function(c) "?").ToArray())
    End Function

    Private Sub AggiungiParametriChiavi(ByVal Comando As OdbcCommand, ByVal Chiavi As List(Of Integer))
        For i As Integer = 0 To Chiavi.Count - 1
            Comando.Parameters.AddWithValue("@Chiave" & i, Chiavi(i))
        Next
    End Sub

    ''' <summary>
    ''' Outermost overload of the lookup by DDT key: opens and closes its own connection and returns
    ''' Nothing on failure.
    ''' </summary>
    Function RecuperaListaTestataFattVenDaChiaveDDT(ByVal ChiaveDDT As Integer) As ArrayList

        Dim db As New Odbc.OdbcConnection

        Try

            db.ConnectionString = Login.DBAziendaString
            db.Open()

            Dim DBdataTran As OdbcTransaction = Nothing

            Dim Lista As ArrayList = RecuperaListaTestataFattVenDaChiaveDDT(db, DBdataTran, ChiaveDDT)

            db.Close()

            Return Lista

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)
            Return Nothing

        Finally

            If db.State <> ConnectionState.Closed Then
                db.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Same lookup on a caller-owned connection, with no transaction.
    ''' </summary>
    Function RecuperaListaTestataFattVenDaChiaveDDT(ByRef DBdata As OdbcConnection, ByVal ChiaveDDT As Integer) As ArrayList

        Try

            Return RecuperaListaTestataFattVenDaChiaveDDT(DBdata, Nothing, ChiaveDDT)

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Finds the headers of every invoice having at least one row in dt_fatven_rows that points to
    ''' the given DDT key. DISTINCT in the subquery means an invoice with several rows for the same
    ''' DDT appears once. The key is written into the SQL as a numeric literal, so the command has
    ''' no parameters. There is no ORDER BY, so row order is whatever the database returns.
    ''' </summary>
    Function RecuperaListaTestataFattVenDaChiaveDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDT As Integer) As ArrayList

        Try

            Dim Ris As New ArrayList()

            Dim sSQL As String

            sSQL = "SELECT * FROM dt_fatven_head " &
                   "WHERE CHIAVE IN (SELECT DISTINCT CHIAVEFATTURA FROM dt_fatven_rows WHERE CHIAVEDDT=" & ChiaveDDT & ")"

            Dim InstCom As OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                InstCom = New OdbcCommand(sSQL, DBdata)
            Else
                InstCom = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If

            Dim DataDatIn As New OdbcDataAdapter(InstCom)
            Dim rec As New DataTable

            DataDatIn.Fill(rec)
            Dim [Enum] As IEnumerator = rec.Rows.GetEnumerator()

            While ([Enum].MoveNext())

                Ris.Add(RiempiStrutturaTestataFatturaVendita([Enum]))
            End While

            Return Ris

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Outermost overload of the pre-invoice search: opens its own connection and logs and returns
    ''' Nothing on failure.
    ''' </summary>
    Function RecuperaListaPreFatture(ByVal ListaChiaviFatt As String, ByVal DataFatturaDa As Integer, ByVal DataFatturaA As Integer, ByVal NumeroDa As String, ByVal NumeroA As String, ByVal Agente As String) As ArrayList

        Dim db As New Odbc.OdbcConnection

        Try

            db.ConnectionString = Login.DBAziendaString
            db.Open()

            Dim DBdataTran As OdbcTransaction = Nothing

            Dim Lista As ArrayList = RecuperaListaPreFatture(db, DBdataTran, ListaChiaviFatt, DataFatturaDa, DataFatturaA, NumeroDa, NumeroA, Agente)

            db.Close()

            Return Lista

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)
            Return Nothing

        Finally

            If db.State <> ConnectionState.Closed Then
                db.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Pre-invoice search on a caller-owned connection, without a transaction.
    ''' </summary>
    Function RecuperaListaPreFatture(ByRef DBdata As OdbcConnection, ByVal ListaChiaviFatt As String, ByVal DataFatturaDa As Integer, ByVal DataFatturaA As Integer, ByVal NumeroDa As String, ByVal NumeroA As String, ByVal Agente As String) As ArrayList

        Try

            Return RecuperaListaPreFatture(DBdata, Nothing, ListaChiaviFatt, DataFatturaDa, DataFatturaA, NumeroDa, NumeroA, Agente)

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Core pre-invoice search over the vl_fatven_head_enti view, always restricted to
    ''' PREFATTURA=1. Each remaining filter is appended only when its argument is set. Example: keys
    ''' "4,9", NumeroDa "10" and Agente "AG1" give "... AND CHIAVE IN (?,?) AND NUMEROFATTURA&gt;=?
    ''' AND AGENTE=?" bound to 4, 9, "10", "AG1".
    ''' </summary>
    Function RecuperaListaPreFatture(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ListaChiaviFatt As String, ByVal DataFatturaDa As Integer, ByVal DataFatturaA As Integer, ByVal NumeroDa As String, ByVal NumeroA As String, ByVal Agente As String) As ArrayList

        Try

            Dim Ris As New ArrayList()
            Dim sSQL As String

            sSQL = "SELECT * FROM vl_fatven_head_enti WHERE PREFATTURA=1"

            ' Starts empty so that AggiungiParametriChiavi adds nothing when no key list was
            ' supplied.
            Dim Chiavi As New List(Of Integer)

            ' In Visual Basic a Nothing string compares equal to "", so a Nothing key list skips
            ' this filter as well.
            If ListaChiaviFatt <> "" Then
                Chiavi = ChiaviDaLista(ListaChiaviFatt)
                sSQL &= " AND CHIAVE IN (" & SegnapostoChiavi(Chiavi) & ")"
            End If

            ' Date bounds are integers converted to text and checked with Utility.IsDate. A value
            ' that fails the check simply drops that bound. Accepted values are embedded as
            ' numeric literals, not as parameters.
            If Utility.IsDate(CStr(DataFatturaDa)) Then
                sSQL &= " AND DATAFATTURA>=" & DataFatturaDa
            End If

            If Utility.IsDate(CStr(DataFatturaA)) Then
                sSQL &= " AND DATAFATTURA<=" & DataFatturaA
            End If

            ' The invoice-number and agent filters use placeholders whose values are added below.
            ' These follow the key placeholders in the SQL.
            If NumeroDa <> "" Then
                sSQL &= " AND NUMEROFATTURA>=?"
            End If

            If NumeroA <> "" Then
                sSQL &= " AND NUMEROFATTURA<=?"
            End If

            If Agente <> "" Then
                sSQL &= " AND AGENTE=?"
            End If


            Dim InstCom As OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                InstCom = New OdbcCommand(sSQL, DBdata)
            Else
                InstCom = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If

            ' Parameter order must mirror placeholder order in the SQL: keys first, then NumeroDa,
            ' NumeroA and Agente, each only if its filter was appended.
            AggiungiParametriChiavi(InstCom, Chiavi)

            If NumeroDa <> "" Then
                InstCom.Parameters.AddWithValue("@NumeroDa", NumeroDa)
            End If

            If NumeroA <> "" Then
                InstCom.Parameters.AddWithValue("@NumeroA", NumeroA)
            End If

            If Agente <> "" Then
                InstCom.Parameters.AddWithValue("@Agente", Agente)
            End If

            Dim DataDatIn As New OdbcDataAdapter(InstCom)
            Dim rec As New DataTable

            DataDatIn.Fill(rec)
            Dim [Enum] As IEnumerator = rec.Rows.GetEnumerator()

            While ([Enum].MoveNext())

                Ris.Add(RiempiStrutturaTestataFatturaVendita([Enum]))
            End While

            Return Ris

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Outermost overload of the key search by date range: owns its connection and returns Nothing
    ''' on failure.
    ''' </summary>
    Function RecuperaChiaviDaDate(ByVal DataInizio As String, ByVal DataFine As String, ByVal EscludiTrasferite As Boolean, ByVal EscludiAnomalieScarti As Boolean) As ArrayList
        Dim db As New Odbc.OdbcConnection
        Try
            db.ConnectionString = Login.DBAziendaString
            db.Open()

            Dim Risultato As ArrayList = RecuperaChiaviDaDate(db, DataInizio, DataFine, EscludiTrasferite, EscludiAnomalieScarti)
            db.Close()

            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If db.State <> ConnectionState.Closed Then
                db.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Key search on a caller-owned connection, without a transaction.
    ''' </summary>
    Function RecuperaChiaviDaDate(ByRef DBData As OdbcConnection, ByVal DataInizio As String, ByVal DataFine As String, ByVal EscludiTrasferite As Boolean, ByVal EscludiAnomalieScarti As Boolean) As ArrayList
        Try
            Return RecuperaChiaviDaDate(DBData, Nothing, DataInizio, DataFine, EscludiTrasferite, EscludiAnomalieScarti)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns only the CHIAVE values, not full headers. It selects invoices of the current company
    ''' with empty STATO, within the optional date bounds, not blocked, not pre-invoices, with a
    ''' causale in the list from RecuperaListaCausaliFattEle, and whose intestatario is absent from
    ''' the an_enti_pfin subquery. Optional flags remove further electronic-invoice states.
    ''' </summary>
    Function RecuperaChiaviDaDate(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal DataInizio As String, ByVal DataFine As String, ByVal EscludiTrasferite As Boolean, ByVal EscludiAnomalieScarti As Boolean) As ArrayList
        Try

            Dim FunzAna As New FunzioniAnagrafiche(Login)
            Dim ListaCausaliFattEle As ArrayList = FunzAna.RecuperaListaCausaliFattEle(DBData, DBDataTran)

            ' A Nothing list is treated as a failure rather than as "no causali". The throw is
            ' caught below, so the method logs and returns Nothing.
            If ListaCausaliFattEle Is Nothing Then
                Throw New Exception("er_RecuperaListaCausaliFattEle")
            End If

            Dim CausaliDaEscludere As String = ""
            ' Despite the variable name, these codes become an inclusion list. Each code is
            ' trimmed, passed through Utility.ValidateString for SQL, and followed by a comma.
            ' Example: ["A", "B"] gives "A,B," and then "A,B" after the trim below, which later
            ' becomes "IN ('A','B')". An empty list gives "IN ('')".
            For Each Causale As String In ListaCausaliFattEle
                CausaliDaEscludere &= Utility.ValidateString((Causale & "").Trim, TelnoVan.TelnoVan.MatchType.Sql) & ","
            Next

            If (CausaliDaEscludere & "").Trim.EndsWith(",") Then
                CausaliDaEscludere = (CausaliDaEscludere & "").Trim.TrimEnd(","c)
            End If


            Dim SQL As String = "SELECT CHIAVE FROM dt_fatven_head"

            ' This first "?" is bound to @Azienda. A second "?" inside the an_enti_pfin subquery
            ' is bound to @AziendaPfin. Both take the same value, but ODBC binds them by position,
            ' so their order must stay aligned.
            SQL &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"

            ' DataInizio and DataFine are strings checked with Utility.IsDate and concatenated
            ' unquoted, so they are compared as numbers.
            If Utility.IsDate(DataInizio) Then
                SQL &= " AND DATAFATTURA >= " & DataInizio
            End If

            If Utility.IsDate(DataFine) Then
                SQL &= " AND DATAFATTURA <= " & DataFine
            End If
            ' The blocked state is excluded in every case. The ModStatoFattEnum values are written
            ' into the SQL as literals.
            SQL &= " AND STATOFATTELETTRONICA <> " & ModStatoFattEnum.Bloccata

            ' When set, this also drops invoices in any of the five listed flow, sending or
            ' manual-exclusion states.
            If EscludiTrasferite Then
                SQL &= " AND STATOFATTELETTRONICA <> " & ModStatoFattEnum.IncludiNelFlusso
                SQL &= " AND STATOFATTELETTRONICA <> " & ModStatoFattEnum.IncludiNelFlussoManualmente
                SQL &= " AND STATOFATTELETTRONICA <> " & ModStatoFattEnum.Inviata
                SQL &= " AND STATOFATTELETTRONICA <> " & ModStatoFattEnum.InAttesaInviio
                SQL &= " AND STATOFATTELETTRONICA <> " & ModStatoFattEnum.EsclusaManualmente
            End If

            ' Drops ScartoNAK. It keeps Anomalia invoices only when the correlated subquery
            ' returns 1, meaning the single dt_fattele_state row it picks has an ERRORCODE
            ' containing 'S100a'. The row is picked by TOP 1 or LIMIT 1 with no ordering, and an
            ' invoice with no state row gets NULL, which fails "1 =".
            If EscludiAnomalieScarti Then
                SQL &= " AND STATOFATTELETTRONICA <> " & ModStatoFattEnum.ScartoNAK
                SQL &= " AND (STATOFATTELETTRONICA <> " & ModStatoFattEnum.Anomalia &
                             " OR (1 = ("

                ' Row limiting differs by dialect. SQL Server puts TOP 1 after SELECT, MySQL
                ' appends LIMIT 1 at the end, and any other DBType gets neither.
                Select Case Login.DBType
                    Case TelnoVan.TelnoVan.DBType.MySQL
                        SQL &= " SELECT  "
                    Case TelnoVan.TelnoVan.DBType.SqlServer
                        SQL &= " SELECT TOP 1 "
                End Select

                SQL &= "  CASE WHEN st.ERRORCODE LIKE '%S100a%' THEN 1 ELSE 0 END "
                SQL &= " FROM dt_fattele_state as st"

                ' Correlates each state row with the outer invoice through CHIAVEFATT.
                SQL &= " where st.CHIAVEFATT = CHIAVE "

                Select Case Login.DBType
                    Case TelnoVan.TelnoVan.DBType.MySQL
                        SQL &= " LIMIT 1"
                    Case TelnoVan.TelnoVan.DBType.SqlServer
                End Select

                ' Closes, in order, the subquery, the "1 = (" comparison and the OR group opened
                ' with the Anomalia test.
                SQL &= " )))"
            End If

            ' The comma-joined codes are turned into a quoted IN list by replacing each comma with
            ' "','".
            SQL &= " AND CAUSALE IN ('" & CausaliDaEscludere.Replace(",", "','") & "')"
            ' Pre-invoices are excluded here, the opposite of RecuperaListaPreFatture, which
            ' requires PREFATTURA=1.
            SQL &= " AND PREFATTURA = 0"

            ' Excludes any intestatario listed in an_enti_pfin for this company, with empty STATO,
            ' whose PAPR equals ApplicazioniEsternePrivacy.ModalitaFirmareDigitalmenteDocumenti.
            SQL &= " AND INTESTATARIO NOT IN " &
                   "(SELECT ELEMENTO FROM an_enti_pfin WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')" &
                   " AND PAPR = " & ApplicazioniEsternePrivacy.ModalitaFirmareDigitalmenteDocumenti &
                   ")"


            Dim Command As OdbcCommand = Nothing

            If DBDataTran IsNot Nothing Then
                Command = New OdbcCommand(SQL, DBData, DBDataTran)
            Else
                Command = New OdbcCommand(SQL, DBData)
            End If

            ' Appending "" turns a Nothing company code into an empty string. The same value fills
            ' both DITTA placeholders.
            Command.Parameters.AddWithValue("@Azienda", Login.Azienda & "")
            Command.Parameters.AddWithValue("@AziendaPfin", Login.Azienda & "")

            Dim Da As New OdbcDataAdapter(Command)
            Dim Rec As New DataTable

            Da.Fill(Rec)

            Dim [Enum] As IEnumerator = Rec.Rows.GetEnumerator
            Dim Risultati As New ArrayList
            While [Enum].MoveNext
                ' Only the CHIAVE column is read. Each value is added as returned by the data
                ' table, without conversion to Integer.
                Risultati.Add([Enum].Current("CHIAVE"))
            End While

            Return Risultati

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Outermost creation overload. It opens two connections to the same database: db is passed as
    ''' the read connection, and dbUpdate carries the transaction used for all writes. It commits
    ''' only when the core returns a positive id. Otherwise it rolls back and returns -1, so a
    ''' partially written header is never kept.
    ''' </summary>
    Public Function CreaTestataFatturaVendita(ByVal NumeroFattura As String,
                                              ByVal DataFattura As Integer,
                                              ByVal codIntestatario As String,
                                              ByVal codClieFat As String,
                                              ByVal indirizzoClieFatt As Integer,
                                              ByVal rifClieSped As String,
                                              ByVal IndirizzoClieSped As Integer,
                                              ByVal CausaleVendita As String,
                                              ByVal ModalitaPagamento As String,
                                              ByVal Valuta As String,
                                              ByVal AspettoEsterioreDeiBeni1 As String,
                                              ByVal AspettoEsterioreDeiBeni2 As String,
                                              ByVal ModalitaConsegna As String,
                                              ByVal ModalitaSpedizione As String,
                                              ByVal Vettore As String,
                                              ByVal Vettore2 As String,
                                              ByVal EsenzioneIva As Integer,
                                              ByVal ContattoRifFatturazione As Integer,
                                              ByVal ContattoRifSpedizione As Integer,
                                              ByVal BancaAppoggio As String,
                                              ByVal OrigineMerce As String,
                                              ByVal ScontoPagamento As Decimal,
                                              ByVal tipoScontoPag As FunzioniModalitaPagamento.tipoScontoPag,
                                              ByVal ContattoRifIntestatario As Integer,
                                              ByVal IndirizzoIntestatario As Integer,
                                              ByVal BancaCliente As String,
                                              ByVal InserisciNoteElemento As Boolean,
                                              ByVal RicalcolaEsenzioneIVA As Boolean,
                                              ByVal DataDecorrenzaPag As Integer,
                                              ByVal PreFattura As Boolean,
                                              ByVal Raggruppa As FunzioniFattureVendita.RaggrupaRighe,
                                              ByVal Origine As String,
                                              ByVal RiferimentiFatture As String,
                                              ByVal RiferimentiDDT As String,
                                              ByVal DataDDTRiferimento As Integer,
                                              ByVal MotivazioneDoc As String,
                                              ByVal Cambio As Decimal,
                                              ByVal BolloVirtuale As Boolean,
                                              ByVal RifFattEle As String,
                                              ByVal FattDaEmettere As Boolean,
                                              ByVal DataFattDaEmettere As Integer) As Integer

        Dim db As New Odbc.OdbcConnection
        Dim dbUpdate As New Odbc.OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try

            db.ConnectionString = Login.DBAziendaString
            db.Open()

            dbUpdate.ConnectionString = Login.DBAziendaString
            dbUpdate.Open()

            ' Only dbUpdate is transactional. Reads done through db run outside this transaction.
            DBTran = dbUpdate.BeginTransaction()

            Dim Ris As Integer = CreaTestataFatturaVendita(dbUpdate, DBTran, db,
                                                           NumeroFattura,
                                                           DataFattura,
                                                           codIntestatario,
                                                           codClieFat,
                                                           indirizzoClieFatt,
                                                           rifClieSped,
                                                           IndirizzoClieSped,
                                                           CausaleVendita,
                                                           ModalitaPagamento,
                                                           Valuta,
                                                           AspettoEsterioreDeiBeni1,
                                                           AspettoEsterioreDeiBeni2,
                                                           ModalitaConsegna,
                                                           ModalitaSpedizione,
                                                           Vettore,
                                                           Vettore2,
                                                           EsenzioneIva,
                                                           ContattoRifFatturazione,
                                                           ContattoRifSpedizione,
                                                           BancaAppoggio,
                                                           OrigineMerce,
                                                           ScontoPagamento,
                                                           tipoScontoPag,
                                                           ContattoRifIntestatario,
                                                           IndirizzoIntestatario,
                                                           BancaCliente,
                                                           InserisciNoteElemento,
                                                           RicalcolaEsenzioneIVA,
                                                           DataDecorrenzaPag,
                                                           PreFattura,
                                                           Raggruppa,
                                                           Origine,
                                                           RiferimentiFatture,
                                                           RiferimentiDDT,
                                                           DataDDTRiferimento,
                                                           MotivazioneDoc,
                                                           Cambio,
                                                           BolloVirtuale,
                                                           RifFattEle,
                                                           FattDaEmettere,
                                                           DataFattDaEmettere)

            ' The core reports failure as -1 after logging. Treating anything not positive as an
            ' error routes both 0 and -1 to the rollback below.
            If Not Ris > 0 Then
                Throw New Exception("er_CreaTestataFatturaVendita")
            End If

            DBTran.Commit()

            dbUpdate.Close()
            db.Close()

            Return Ris

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)

            ' DBTran stays Nothing if opening a connection or starting the transaction failed, so
            ' there is nothing to roll back.
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If

            Return -1

        Finally

            ' Closes both connections whether the transaction was committed or rolled back.
            If dbUpdate.State <> ConnectionState.Closed Then
                dbUpdate.Close()
            End If

            If db.State <> ConnectionState.Closed Then
                db.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Core creation routine. Writes go through DBdata and DBdataTran, and most lookups go through
    ''' DBdataRead. It resolves the intestatario, its customer account, the sales causale, the
    ''' accounting causale and its VAT register, and the stamp amount. Then it inserts the header
    ''' and adds the causale, intestatario and stamp notes. Last, it optionally recalculates the VAT
    ''' exemption. It never commits. On any error it returns -1, leaving rollback to the transaction
    ''' owner.
    ''' </summary>
    Public Function CreaTestataFatturaVendita(ByRef DBdata As OdbcConnection,
                                              ByRef DBdataTran As OdbcTransaction,
                                              ByRef DBdataRead As OdbcConnection,
                                              ByVal NumeroFattura As String,
                                              ByVal DataFattura As Integer,
                                              ByVal codIntestatario As String,
                                              ByVal codClieFat As String,
                                              ByVal IndirizzoClieFatt As Integer,
                                              ByVal rifClieSped As String,
                                              ByVal IndirizzoClieSped As Integer,
                                              ByVal CodiceCausaleVendita As String,
                                              ByVal ModalitaPagamento As String,
                                              ByVal Valuta As String,
                                              ByVal AspettoEsterioreDeiBeni1 As String,
                                              ByVal AspettoEsterioreDeiBeni2 As String,
                                              ByVal ModalitaConsegna As String,
                                              ByVal ModalitaSpedizione As String,
                                              ByVal Vettore As String,
                                              ByVal Vettore2 As String,
                                              ByVal EsenzioneIva As Integer,
                                              ByVal ContattoRifFatturazione As Integer,
                                              ByVal ContattoRifSpedizione As Integer,
                                              ByVal BancaAppoggio As String,
                                              ByVal OrigineMerce As String,
                                              ByVal ScontoPagamento As Decimal,
                                              ByVal tipoScontoPag As FunzioniModalitaPagamento.tipoScontoPag,
                                              ByVal ContattoRifIntestatario As Integer,
                                              ByVal IndirizzoIntestatario As Integer,
                                              ByVal BancaCliente As String,
                                              ByVal InserisciNoteElemento As Boolean,
                                              ByVal RicalcolaEsenzioneIVA As Boolean,
                                              ByVal DataDecorrenzaPag As Integer,
                                              ByVal PreFattura As Boolean,
                                              ByVal Raggruppa As FunzioniFattureVendita.RaggrupaRighe,
                                              ByVal Origine As String,
                                              ByVal RiferimentiFatture As String,
                                              ByVal RiferimentiDDT As String,
                                              ByVal DataDDTRiferimento As Integer,
                                              ByVal MotivazioneDoc As String,
                                              ByVal Cambio As Decimal,
                                              ByVal BolloVirtuale As Boolean,
                                              ByVal RifFattEle As String,
                                              Optional ByVal FattDaEmettere As Boolean = False,
                                              Optional ByVal DataFattDaEmettere As Integer = 0) As Integer

        Try

            ' Supplies the optional IMPORTOBOLLODEF and NOTABOLLO values used for the virtual
            ' stamp.
            Dim Parametri As Dictionary(Of String, String) = Utility.GetParameters("GestioneFattureVendita", "", True)

            ' Used to parse the stamp amount. That value has its comma replaced by a dot before
            ' parsing, so "2,00" becomes "2.00" and parses to 2.00.
            Dim FI As New NumberFormatInfo()
            FI.CurrencyDecimalSeparator = ","

            Dim FunzElem As New FunzioniElementi(Login)

            ' The intestatario is read through the transactional connection without addresses. An
            ' empty Codice means it was not found and aborts creation.
            Dim AnaEle As FunzioniElementi.AnagraficaElementi = FunzElem.PrelevaAnagraficaElementi(DBdata, DBdataTran, codIntestatario, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)

            If (AnaEle.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & codIntestatario)
            End If

            'cf/iva intestatario.
            Dim CfIvaIntestatario As String = ""

            ' The VAT number takes precedence over the fiscal code. When both are empty, an empty
            ' string is stored.
            If AnaEle.PartitaIVA <> "" Then
                CfIvaIntestatario = AnaEle.PartitaIVA
            ElseIf AnaEle.CodiceFiscale <> "" Then
                CfIvaIntestatario = AnaEle.CodiceFiscale
            End If

            'recupero il Conto Cliente
            Dim Contocliente As String = CalcolaContoClienteTestataFattura(DBdata, DBdataTran, codIntestatario)

            'recupera la causale passata.
            Dim FunzAna As New FunzioniAnagrafiche(Login)
            ' The sales causale comes from the read connection. An empty Codice means it does not
            ' exist and aborts creation.
            Dim CausaleVen As FunzioniAnagrafiche.CausaleVendita = FunzAna.RecuperaCausaleVendita(DBdataRead, CodiceCausaleVendita)

            If (CausaleVen.Codice & "").Trim = "" Then
                Throw New Exception("er_CausaleVendita_" & CodiceCausaleVendita)
            End If

            Dim CausaleContabile As FunzioniAnagrafiche.CausaleContabile
            Dim CodCausaleContabile As String = ""

            'determina il locale/estero del documento.
            Dim LocaEst As FunzioniAnagrafiche.LocaEst = FunzioniAnagrafiche.LocaEst.Nessuno
            Dim NazioneIva As Boolean = False

            ' Classifies the document as local when the intestatario's nation equals the
            ' company's. Otherwise it looks the nation up: an EU nation gives Cee, any other gives
            ' ExtraCee, and an unknown nation aborts creation. The classification is computed even
            ' when the causale's own fiscal causale makes it unnecessary.
            If AnaEle.Nazione = Login.NazioneAzienda Then
                LocaEst = FunzioniAnagrafiche.LocaEst.Locale
            Else

                Dim NAZ As FunzioniAnagrafiche.Nazione = FunzAna.RecuperaNazione(DBdataRead, AnaEle.Nazione)

                If Not NAZ.Codice > 0 Then
                    Throw New Exception("er_RecuperaNazione_" & AnaEle.Nazione)
                End If

                If NAZ.UE Then
                    LocaEst = FunzioniAnagrafiche.LocaEst.Cee
                Else
                    LocaEst = FunzioniAnagrafiche.LocaEst.ExtraCee
                End If

            End If

            'se c'è la causale base nella causale vendita, la mette nella fattura.
            If (CausaleVen.CausaleFiscale & "").Trim <> "" Then
                ' A fiscal causale set on the sales causale wins. Otherwise a code is read from
                ' configuration using the causale type, the intestatario code, the local/foreign
                ' class and StatoPresenzaFattEle.No.
                CodCausaleContabile = (CausaleVen.CausaleFiscale & "").Trim

            Else

                'se non c'è, ne prende una dal conf.
                CodCausaleContabile = FunzAna.RecuperaCodiceCausaleContDaConf(DBdataRead, FunzioniAnagrafiche.TipoCausale.Vendita, (CausaleVen.TipoCausale & "").Trim, (AnaEle.Codice & "").Trim, LocaEst, FunzioniAnagraficheCoge.StatoPresenzaFattEle.No, False)

            End If


            ' Neither source produced an accounting causale, so creation stops.
            If (CodCausaleContabile & "").Trim = "" Then
                Throw New Exception("er_causalecontabileCausVen_" & CausaleVen.Codice)
            End If

            'recupero la causale contabile indicata in CodCausaleContabile
            CausaleContabile = FunzAna.RecuperaCausaleContabile(DBdataRead, (CodCausaleContabile & "").Trim)
            ' The accounting causale must name a VAT register, because its CodRegIva is written
            ' into the header. The error text carries the sales causale code.
            If (CausaleContabile.CodRegIva & "").Trim = "" Then
                Throw New Exception("er_RecuperaCausaleContabile_RegistroIVA_" & CodiceCausaleVendita)
            End If

            ' The stamp amount stays 0 unless BolloVirtuale is set and IMPORTOBOLLODEF is present
            ' and non-empty. BolloVirtuale itself is stored either way.
            Dim ImportoBollo As Decimal = 0

            If Parametri.ContainsKey("IMPORTOBOLLODEF") Then
                If Parametri("IMPORTOBOLLODEF") <> "" Then
                    If BolloVirtuale Then
                        ImportoBollo = Decimal.Parse(Parametri("IMPORTOBOLLODEF").Replace(",", "."), FI)
                    End If
                End If
            End If

            ' Inserts the header in the caller's transaction, storing the looked-up causale code
            ' and the VAT register just resolved. A positive id is required to continue.
            Dim IDFatt As Integer = InserisciTestataFatturaVendita_Dati(DBdata, DBdataTran,
                                                                        NumeroFattura,
                                                                        DataFattura,
                                                                        codIntestatario,
                                                                        codClieFat,
                                                                        IndirizzoClieFatt,
                                                                        rifClieSped,
                                                                        IndirizzoClieSped,
                                                                        CausaleVen.Codice,
                                                                        ModalitaPagamento,
                                                                        Valuta,
                                                                        AspettoEsterioreDeiBeni1,
                                                                        AspettoEsterioreDeiBeni2,
                                                                        ModalitaConsegna,
                                                                        ModalitaSpedizione,
                                                                        Vettore,
                                                                        Vettore2,
                                                                        RiferimentiFatture,
                                                                        Contocliente,
                                                                        EsenzioneIva,
                                                                        (CausaleContabile.CodRegIva & "").Trim,
                                                                        ContattoRifFatturazione,
                                                                        ContattoRifSpedizione,
                                                                        BancaAppoggio,
                                                                        OrigineMerce,
                                                                        ScontoPagamento,
                                                                        tipoScontoPag,
                                                                        ContattoRifIntestatario,
                                                                        IndirizzoIntestatario,
                                                                        BancaCliente,
                                                                        DataDecorrenzaPag,
                                                                        PreFattura,
                                                                        CfIvaIntestatario,
                                                                        Raggruppa,
                                                                        Origine,
                                                                        RiferimentiDDT,
                                                                        DataDDTRiferimento,
                                                                        MotivazioneDoc,
                                                                        Cambio,
                                                                        BolloVirtuale,
                                                                        ImportoBollo,
                                                                        RifFattEle,
                                                                        FattDaEmettere,
                                                                        DataFattDaEmettere)

            If Not IDFatt > 0 Then
                Throw New Exception("er_InserisciTestataFatturaVendita_Dati")

            End If


            ' The "FATVEN" document type must resolve from the causale. A missing type aborts
            ' creation, and the caller rolls back the inserted header.
            Dim Documentale As New FunzioniDocumentale(Login)
            Dim TipoDocVenditaCliente As String = Documentale.RecuperaTipoDoc_DaCausale(DBdataRead, "FATVEN", FunzioniAnagrafiche.TipoCausale.Vendita, CausaleVen.TipoCausale, CausaleVen.Codice)

            If (TipoDocVenditaCliente Is Nothing) OrElse (TipoDocVenditaCliente = "") Then
                Throw New Exception("Er_RecuperaTipoDoc_DaCausale_FATVEN_" & CausaleVen.Codice)
            End If

            Dim TipoDocFatturaVendita As String = "FATTURAVENDITA"

            'se c'è la causale vendita
            If (CausaleVen.Codice & "").Trim <> "" Then

                'se c'è la nota e c'è il riporto della nota sul tipo doc della fatt di venditra
                If (CausaleVen.Nota & "").Trim <> "" AndAlso (CausaleVen.RiportaNotaSuTipiDoc & "").Trim <> "" Then

                    Dim Riporta As Boolean = False
                    ' The causale note is copied only when RiportaNotaSuTipiDoc contains
                    ' "FATTURAVENDITA" as a substring. Example: "DDT;FATTURAVENDITA" matches. The
                    ' note goes at position "FONDO" with type RiportataDaCausale.
                    If Not CausaleVen.RiportaNotaSuTipiDoc.IndexOf(TipoDocFatturaVendita) = -1 Then
                        Riporta = True
                    End If

                    If Riporta Then

                        'inserisce lanota sulla fattura di vendita.
                        If Not InserisciNotaTestataFatturaVendita(DBdata, DBdataTran, IDFatt, CausaleVen.Nota, "FONDO", True, "", 0, FunzioniCommenti.TipoNota.RiportataDaCausale, 0, Login.Utente) Then
                            Throw New Exception("er_InserisciNotaTestataFatturaVendita")
                        End If

                    End If

                End If

            End If

            ' Copies the intestatario's notes onto the new header. A failure aborts the whole
            ' creation.
            If InserisciNoteElemento Then
                If Not InserisciNoteTestataVenditaDaElemento(DBdata, DBdataTran, IDFatt, codIntestatario, "", "") Then
                    Throw New Exception("er_InserisciNoteTestataVenditaDaElemento_" & codIntestatario)
                End If
            End If

            ' The stamp note depends on BolloVirtuale and a non-blank NOTABOLLO only, so it is
            ' added even when the stamp amount is 0.
            If BolloVirtuale AndAlso Parametri.ContainsKey("NOTABOLLO") AndAlso (Parametri("NOTABOLLO") & "").Trim <> "" Then
                If Not InserisciNotaTestataFatturaVendita(DBdata, DBdataTran, IDFatt, (Parametri("NOTABOLLO") & "").Trim, "FONDO", True, "", 0, FunzioniCommenti.TipoNota.BolloVirtuale, 0, Login.Utente) Then
                    Throw New Exception("er_InserisciNotaTestataFatturaVenditaBOLLO")
                End If
            End If

            ' se da inserimento o da parametro, ricalcola l'esenzione IVA.
            If RicalcolaEsenzioneIVA Then
                ' Runs after every note insert, on the already inserted header, with "inserimento"
                ' as context.
                If Not RicalcolaEsenzioneIVAFatturaVendita(DBdata, DBdataTran, IDFatt, "inserimento") Then
                    Throw New Exception("er_RicalcolaEsenzioneIVAFatturaVendita_" & IDFatt)
                End If
            End If

            ' The id is returned with the transaction still open. The caller decides whether to
            ' commit.
            Return IDFatt

        Catch Err As Exception
            ' Nothing is rolled back here. The -1 signals the transaction owner to roll back the
            ' partial insert.
            Utility.LogRecord(Err, Login.Utente)
            Return -1
        End Try

    End Function

#End Region


End Class
