' Checks the receivables chosen for a RIBA batch and builds a message per receivable. It also
' creates the batch with its text document, rebuilds that document, assigns effects to a batch,
' turns effects into payments, and hands out effect numbers. Most operations come in pairs: a
' public wrapper opens its own connections and transactions, calls an overload that works inside
' the caller's transaction, and then commits. The inner overloads log any failure and return 0,
' False or Nothing; the wrapper turns that result into an exception so every open transaction
' rolls back. Comma-separated key lists from callers always become positional ODBC parameters
' through AggiungiParametriElenco.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniScadenziari

#Region "RIBA"

    ''' <summary>
    ''' Builds one message per receivable and appends it to RitornaElencoScadenze, which is not
    ''' cleared first. It returns True only if none of the loaded rows failed a check. The checks
    ''' are: already in a batch, payment type not "R", client has no tax code, no client bank on the
    ''' receivable, empty locality on the first address, neither IBAN nor bank, and an ABI-CAB pair
    ''' not found in an_banche. ToolTip selects plain text with newlines; otherwise it uses HTML
    ''' with &lt;BR&gt; and red markup. Any exception replaces the whole output with "Errore
    ''' generico" and returns False.
    ''' </summary>
    Public Function ControllaDatiDistintaRiba(ByRef DBdata As Odbc.OdbcConnection, ByVal ElencoScadenze As String, ByRef Language As Dictionary(Of String, String), ByRef RitornaElencoScadenze As String, ByVal ToolTip As Boolean) As Boolean
        Try
            Dim Stringa As String = ""
            Dim Errore As Boolean = False
            Dim Anagrafica As FunzioniElementi.AnagraficaElementi = Nothing
            Dim Indirizzo As FunzioniElementi.AnagraficaIndirizzo = Nothing
            Dim Dati_Finanziari As FunzioniElementi.ParametriFinanziari = Nothing
            Dim ValoreScalare As Object = Nothing
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim ErroreTotale As Boolean = False

            'Faccio il controllo Integrità su tutte le scadenze passate
            Dim DbCommand As New Odbc.OdbcCommand("", DBdata)
            ' Each key in ElencoScadenze becomes its own "?" placeholder, bound on DbCommand, so
            ' the IN list matches the number of non-blank keys.
            Dim StringaSql As String = "SELECT * FROM dt_scad WHERE CHIAVE IN (" & AggiungiParametriElenco(DbCommand, ElencoScadenze) & ")"
            DbCommand.CommandText = StringaSql
            Dim DbAdapindirizzoter As New Odbc.OdbcDataAdapter(DbCommand)
            Dim dsindirizzo As New DataTable
            DbAdapindirizzoter.Fill(dsindirizzo)

            Dim numerorigheindirizzo As IEnumerator = dsindirizzo.Rows.GetEnumerator
            Dim res As New FunzioniElementi(Login)

            While numerorigheindirizzo.MoveNext
                Stringa = ""
                Errore = False

                'Mi prendo i dati anagrafici del Committente sintetico
                Anagrafica = res.PrelevaAnagraficaElementi(DBdata, numerorigheindirizzo.Current.Item("INTESTATARIO"), FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, False, False)

                ' The separator comes before each receivable, so the output starts with a newline
                ' or <BR> even when there is only one row.
                If ToolTip = True Then
                    Stringa &= Environment.NewLine
                Else
                    Stringa &= "<BR>"
                End If


                ' DATASCADENZA holds a yyyyMMdd value; it is parsed into a DateTime and
                ' concatenated with its default string form. Missing language keys fall back to
                ' the key text itself.
                Stringa &= (If(Language.ContainsKey("scadenzadel"), Language("scadenzadel"), "scadenzadel") & " " & DateTime.ParseExact(numerorigheindirizzo.Current.Item("DATASCADENZA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo) & " ")
                Stringa &= (If(Language.ContainsKey("per"), Language("per"), "per") & " " & Anagrafica.RagioneSociale & " ")
                Stringa &= (If(Language.ContainsKey("fatturanum"), Language("fatturanum"), "fatturanum") & " ") & numerorigheindirizzo.Current.Item("NUMEROFATTURA")
                ' A nonzero CHIAVEDISTINTA means the receivable already belongs to another batch
                ' and cannot be added again.
                If numerorigheindirizzo.Current.Item("CHIAVEDISTINTA") <> 0 Then
                    Errore = True
                    Stringa &= " " & If(Language.ContainsKey("giaassegnatoaunadistinta"), Language("giaassegnatoaunadistinta"), "giaassegnatoaunadistinta") & ","
                End If
                'Devo fare il controllo che il tipo di pagamento sia RIBA
                If numerorigheindirizzo.Current.Item("TIPOPAGAMENTO") <> "R" Then
                    Errore = True
                    Stringa &= " " & If(Language.ContainsKey("noneriba"), Language("noneriba"), "noneriba") & ","
                End If
                If Anagrafica.CodiceFiscale = "" Then
                    Errore = True
                    Stringa &= " " & If(Language.ContainsKey("clientenonhacodicefiscale"), Language("clientenonhacodicefiscale"), "clientenonhacodicefiscale") & ","
                End If
                If numerorigheindirizzo.Current.Item("BANCACLIENTE") = "" Then
                    Errore = True
                    Stringa &= " " & If(Language.ContainsKey("bancaclientenonpresentesuscadenza"), Language("bancaclientenonpresentesuscadenza"), "bancaclientenonpresentesuscadenza") & ","
                End If
                Indirizzo = Nothing
                ' Only the first address of the client is checked for a locality.
                If Not Anagrafica.Indirizzi Is Nothing AndAlso Anagrafica.Indirizzi.Count > 0 Then Indirizzo = Anagrafica.Indirizzi(0)
                If Indirizzo.Localita = "" Then
                    Errore = True
                    Stringa &= " " & If(Language.ContainsKey("clientenonhaindirizzo"), Language("clientenonhaindirizzo"), "clientenonhaindirizzo") & ","
                End If
                Dati_Finanziari = Anagrafica.AttributiFinanziari
                ' The client fails only when both IBAN and bank are blank; either one alone is
                ' enough.
                If (Dati_Finanziari.IBAN Is Nothing OrElse Dati_Finanziari.IBAN = "") AndAlso
                 (Dati_Finanziari.Banca Is Nothing OrElse Dati_Finanziari.Banca = "") Then
                    Errore = True
                    Stringa &= " " & If(Language.ContainsKey("clientenonhabanca"), Language("clientenonhabanca"), "clientenonhabanca") & ","
                End If

                ' An IBAN field containing a dash is read as "ABI-CAB": "12345-67890" looks up ABI
                ' "12345" with CAB "67890". A value without a dash skips this lookup.
                If Dati_Finanziari.IBAN IsNot Nothing AndAlso (Dati_Finanziari.IBAN.IndexOf("-") <> -1) Then
                    StringaSql = "SELECT COUNT(*) FROM an_banche WHERE ABI=? AND CAB=?"
                    DbCommand = New Odbc.OdbcCommand(StringaSql, DBdata)
                    DbCommand.Parameters.AddWithValue("@ABI", Dati_Finanziari.IBAN.Split("-")(0))
                    DbCommand.Parameters.AddWithValue("@CAB", Dati_Finanziari.IBAN.Split("-")(1))
                    ValoreScalare = DbCommand.ExecuteScalar

                    ' COUNT(*) returning 0 means no bank branch with that ABI and CAB exists.
                    If ValoreScalare Is DBNull.Value OrElse ValoreScalare = 0 Then
                        Errore = True
                        Stringa &= " " & If(Language.ContainsKey("abicabinesistente"), Language("abicabinesistente"), "abicabinesistente") & ","
                    End If
                End If

                ' In HTML mode a failing receivable is wrapped in red font tags: the opening tag
                ' goes in here and the closing tag after the message.
                If Errore Then
                    ErroreTotale = True
                    If ToolTip = False Then
                        RitornaElencoScadenze &= "<font color=#c00>"
                    End If
                End If

                ' Removes the comma left by the last failed check, so "... fatturanum 12
                ' noneriba," becomes "... fatturanum 12 noneriba".
                If If(Stringa, "").TrimEnd.EndsWith(",") Then Stringa = Stringa.TrimEnd.TrimEnd(",")
                RitornaElencoScadenze &= Stringa
                If Errore Then
                    If ToolTip = False Then
                        RitornaElencoScadenze &= "</font>"
                    End If
                End If
            End While

            ' Rows that pass are still listed in the output; only the return value tells whether
            ' any row failed.
            Return Not ErroreTotale

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RitornaElencoScadenze = "Errore generico"
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens the company and archive databases, each with its own transaction, so the batch row and
    ''' its stored document are committed together or rolled back together. Returns the new batch
    ''' key, or 0 on any failure.
    ''' </summary>
    Private Function CreaDistintaRIBA(ByVal Data As Integer, ByVal IndirizzoDocumento As String, ByVal ChiaveBancaria As String, ByVal AnticipoRiba As Boolean, Optional ByVal KDocumentoRiBa As Integer = 0) As Integer
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Dim DBArchivio As New Odbc.OdbcConnection
        Dim DBArchivioTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            Dim KDistintaRIBA As Integer = CreaDistintaRIBA(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Data, IndirizzoDocumento, ChiaveBancaria, AnticipoRiba, KDocumentoRiBa)
            ' The overload returns 0 instead of throwing, so this throw is what triggers the
            ' rollback of both transactions.
            If KDistintaRIBA <= 0 Then Throw New Exception("er_CreaDistintaRIBA")

            DBdataTran.Commit()
            ' Clearing the reference after commit stops the catch block from rolling back a
            ' company transaction that is already committed if the archive commit fails.
            DBdataTran = Nothing
            DBArchivioTran.Commit()

            DBdata.Close()
            DBArchivio.Close()

            Return KDistintaRIBA
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Return 0
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts the batch header, stores a new document unless a document key was passed in, and
    ''' links the document to the batch. It works entirely inside the caller's transactions and
    ''' never commits. On failure it logs and returns 0, and any rows already written are left for
    ''' the caller to roll back.
    ''' </summary>
    Private Function CreaDistintaRIBA(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                        ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction,
                                        ByVal Data As Integer, ByVal IndirizzoDocumento As String, ByVal ChiaveBancaria As String, ByVal AnticipoRiba As Boolean, Optional ByVal KDocumentoRiBa As Integer = 0) As Integer
        Try
            Dim KDistintaRIBA As Integer = InserisciDistintaRiba_Dati(DBdata, DBdataTran, Data, 0, ChiaveBancaria, AnticipoRiba)
            If KDistintaRIBA <= 0 Then Throw New Exception("er_InserisciDistintaRiba_Dati")

            'Inserisco il documento generato nel database
            If KDocumentoRiBa <= 0 Then   'diverso da zero se ha rielaborato il file
                Dim FunzioniDocumentale As New FunzioniDocumentale(Login)
                ' Data is a yyyyMMdd integer whose year picks the RIBA folder. The file name uses
                ' the current clock, as in RIBA_yyyyMMdd_HHmmss.txt.
                Dim File As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.RIBA, "RIBA", "", "", Date.ParseExact(Data, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).Year, "") & "RIBA_" & Date.Now.ToString("yyyyMMdd_HHmmss") & ".txt"

                ' The batch key is passed as the owner reference of the document, which ties the
                ' stored file back to its dt_scad_riba row.
                KDocumentoRiBa = FunzioniDocumentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, File, IndirizzoDocumento, 0, "Distinta RIBA del " & Data, "RIBA", KDistintaRIBA, "RIBA", KDistintaRIBA, "", 0, "txt", Data, FunzioniDocumentale.TipoPercorso.Relativo, 0, "", 0)
                If KDocumentoRiBa <= 0 Then Throw New Exception("er_SalvaFile")
            End If

            ' Both values are integers, so they are concatenated into the SQL text instead of
            ' bound as parameters.
            Dim StringaSql As String = "UPDATE dt_scad_riba SET CHIAVEDOCUMENTO=" & KDocumentoRiBa & " WHERE CHIAVE=" & KDistintaRIBA
            Dim DbCommand = New Odbc.OdbcCommand(StringaSql, DBdata, DBdataTran)
            ' No row updated means the batch row just inserted was not found, and that counts as a
            ' failure.
            If DbCommand.ExecuteNonQuery <= 0 Then Throw New Exception("er update do")

            Return KDistintaRIBA

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the text file of an existing batch and overwrites its stored document. The batch's
    ''' bank account and document key are read first. Then the batch's effects are collected and the
    ''' file content is generated and written back. DBLettura is a separate connection to the
    ''' general database with no transaction; the company and archive connections are transactional
    ''' and are committed only after the overwrite succeeds.
    ''' </summary>
    Public Function RigeneraFileRiba(ByVal ChiaveRiba As String) As Boolean
        Dim DBLettura As New Odbc.OdbcConnection
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Dim DBArchivio As New Odbc.OdbcConnection
        Dim DBArchivioTran As Odbc.OdbcTransaction = Nothing

        Try
            DBLettura.ConnectionString = Login.DBString
            DBLettura.Open()
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction
            Dim FunzioniDocumentale As New FunzioniDocumentale(Login)

            'RECUPERO LE INFO necessarie E una volta ho tutto butto giu il mio file.
            Dim Stringa As String = "SELECT CONTOCORRENTE,CHIAVEDOCUMENTO FROM dt_scad_riba WHERE CHIAVE=?"
            Dim ComandoSql As New Odbc.OdbcCommand(Stringa, DBdata, DBdataTran)
            ComandoSql.Parameters.AddWithValue("@CHIAVE", If(ChiaveRiba, ""))
            Dim DbReader As Odbc.OdbcDataReader = ComandoSql.ExecuteReader
            Dim ChiaveBancaAzienda As String = ""
            Dim ChiaveRifDocumento As String = ""
            ' If the key matches no row, both values stay empty; if it matches several rows, the
            ' last one read wins.
            While DbReader.Read
                ChiaveBancaAzienda = DbReader("CONTOCORRENTE")
                ChiaveRifDocumento = DbReader("CHIAVEDOCUMENTO")
            End While
            DbReader.Close()

            Dim ElencoEffetti As String = ""
            Stringa = "SELECT  DISTINCT CHIAVEEFFETTO "
            Stringa = Stringa & " FROM " & "vl_scad_eff" & "  "
            ' Effects count for the current company, or when they have no company at all, and only
            ' while their STATO is empty.
            Stringa = Stringa & "WHERE (DITTA IS NULL OR DITTA='' OR DITTA = ?) AND (STATO IS NULL OR STATO='') "
            Stringa = Stringa & " AND CHIAVEDISTINTA = ?"
            ' The scheduler type is an enum value and is concatenated as its number, limiting the
            ' query to client-side effects.
            Stringa = Stringa & " AND TIPOSCADENZIARIO=" & TipoScadenziario.Cliente
            ComandoSql = New Odbc.OdbcCommand(Stringa, DBdata, DBdataTran)
            ComandoSql.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            ComandoSql.Parameters.AddWithValue("@CHIAVEDISTINTA", If(ChiaveRiba, ""))
            DbReader = ComandoSql.ExecuteReader
            While DbReader.Read
                ElencoEffetti &= DbReader("CHIAVEEFFETTO") & ","
            End While
            DbReader.Close()
            ' Turns "5,9," into "5,9" so the list can be passed on as a clean comma-separated list
            ' of keys.
            If ElencoEffetti.EndsWith(",") Then ElencoEffetti = ElencoEffetti.Substring(0, ElencoEffetti.Length - 1) ' Tolgo la virgola finale

            Dim Ris As String = GenerazioneFileDistintaRiba(DBLettura, DBdata, DBdataTran, ChiaveBancaAzienda, ElencoEffetti)
            ' An empty string from the generator is the failure signal, and throwing here rolls
            ' back both transactions.
            If Ris = "" Then Throw New Exception("er_GenerazioneFileRiba")

            Dim res As Integer = FunzioniDocumentale.SovraScriviFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, ChiaveRifDocumento, Ris, Nothing, Nothing, Nothing, Nothing, FunzioniDocumentale.TipoPercorso.Assoluto)
            ' SovraScriviFile must return the same document key it was given; VB compares the
            ' integer with the string key by value, so 42 and "42" match.
            If res <> ChiaveRifDocumento Then Throw New Exception("er_SovraScriviFile")

            DBdataTran.Commit()
            DBdataTran = Nothing
            DBArchivioTran.Commit()
            DBdata.Close()
            DBArchivio.Close()
            DBLettura.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
            If DBLettura.State <> ConnectionState.Closed Then DBLettura.Close()
        End Try
    End Function

    ''' <summary>
    ''' Marks every receivable of the listed effects as 'I' and stamps it with the batch key, batch
    ''' date and audit fields. It then creates the payments for those effects inside the same
    ''' transaction. No updated row counts as failure.
    ''' </summary>
    Private Function AssegnaDistintaRIBAaEffetti(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBdataRead As Odbc.OdbcConnection, ByVal ElencoEffetti As String, ByVal ChiaveDistinta As Integer, ByVal DataDistinta As Integer, ByVal AnticipoRiba As Boolean, ByVal BancaAppoggio As String) As Boolean
        Try
            Dim CMD As New Odbc.OdbcCommand("", DBdata, DBdataTran)
            ' These two parameters must be added before AggiungiParametriElenco appends the list
            ' parameters. ODBC binds by position, and the first two "?" in the SQL are PWUTENTE
            ' and PWPROGRAMMA.
            CMD.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            CMD.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            Dim QS As String = "UPDATE dt_scad SET PWDATA=CURRENT_TIMESTAMP,PWUTENTE=?,PWPROGRAMMA=?,PAGAMENTO='I',CHIAVEDISTINTA=" & ChiaveDistinta & ",DATADISTINTA=" & DataDistinta & " WHERE  CHIAVEEFFETTO IN (" & AggiungiParametriElenco(CMD, ElencoEffetti) & ")"
            CMD.CommandText = QS
            If CMD.ExecuteNonQuery <= 0 Then Throw New Exception("er_update")

            ' Payment creation uses DBdataRead for exchange-rate lookups, so reads there run
            ' outside the write transaction.
            If Not Me.CreaPagamentoEffettiDistinta(DBdata, DBdataTran, DBdataRead, ElencoEffetti, ChiaveDistinta, DataDistinta, AnticipoRiba, BancaAppoggio) Then Throw New Exception("er_EmettiEffettiRIBA_KD_" & ChiaveDistinta)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens two connections to the company database: one transactional for all writes, and a plain
    ''' one that the core overload uses for exchange-rate reads. Only the write connection is
    ''' committed.
    ''' </summary>
    Public Function CreaPagamentoEffettiDistinta(ByVal ElencoEffetti As String, ByVal ChiaveDistinta As Integer, ByVal DataDistinta As Integer, ByVal AnticipoRiba As Boolean, ByVal BancaAppoggio As String) As Boolean
        '******************  MODULO DISTINTA *******************
        Dim DBdataRead As New Odbc.OdbcConnection
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction


            If Not Me.CreaPagamentoEffettiDistinta(DBdata, DBdataTran, DBdataRead, ElencoEffetti, ChiaveDistinta, DataDistinta, AnticipoRiba, BancaAppoggio) Then Throw New Exception("er_CreaPagamentoEffettiDistinta_KD_" & ChiaveDistinta & "_" & ElencoEffetti)

            DBdataTran.Commit()
            DBdata.Close()
            DBdataRead.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBdataRead.State <> ConnectionState.Closed Then DBdataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold a write transaction: only the read connection is opened and
    ''' closed here, and committing is left to the caller.
    ''' </summary>
    Public Function CreaPagamentoEffettiDistinta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ElencoEffetti As String, ByVal ChiaveDistinta As Integer, ByVal DataDistinta As Integer, ByVal AnticipoRiba As Boolean, ByVal BancaAppoggio As String) As Boolean
        '******************  MODULO DISTINTA *******************
        Dim DBdataRead As New Odbc.OdbcConnection
        Try
            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()

            If Not Me.CreaPagamentoEffettiDistinta(DBdata, DBdataTran, DBdataRead, ElencoEffetti, ChiaveDistinta, DataDistinta, AnticipoRiba, BancaAppoggio) Then Throw New Exception("er_CreaPagamentoEffettiDistinta_KD_" & ChiaveDistinta & "_" & ElencoEffetti)

            DBdataRead.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdataRead.State <> ConnectionState.Closed Then DBdataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Core payment logic. It loads the effects, creates one payment header per effect, and links
    ''' the effect to that payment. Outside a batch it also marks the receivables as paid. Finally
    ''' it recalculates the payment state of every invoice involved. It runs inside the caller's
    ''' transaction and returns False after logging on the first failure.
    ''' </summary>
    Public Function CreaPagamentoEffettiDistinta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBdataRead As Odbc.OdbcConnection,
                                                 ByVal ElencoEffetti As String, ByVal ChiaveDistinta As Integer, ByVal DataDistinta As Integer,
                                                 ByVal AnticipoRiba As Boolean, ByVal BancaAppoggio As String) As Boolean
        '******************  MODULO DISTINTA *******************
        Try
            'Cicla sulle righe..inseriscini e fai update!
            Dim QS As String = ""
            Dim CMD As Odbc.OdbcCommand = Nothing

            ' A Nothing result means the effects could not be loaded; an empty list simply skips
            ' the loop.
            Dim ListaEffetti = PrelevaListaEffetti(DBdata, DBdataTran, ElencoEffetti)
            If ListaEffetti Is Nothing Then Throw New Exception("er_PrelevaListaEffetti_" & ElencoEffetti)

            Dim Cambio As Decimal = 0
            Dim NewDataDistinta As Integer = 0
            Dim StatoInvioContabilita As FunzioniScadenziari.StatoInvioContabilita = StatoInvioContabilita.NonInviato
            Dim KPagamento As Integer = 0
            For Each EffettoRiba As Effetto In ListaEffetti
                ' The payment date is the batch date only when there is a real batch key; with key
                ' 0 (plain effect emission) it stays 0.
                NewDataDistinta = 0
                If ChiaveDistinta > 0 Then NewDataDistinta = DataDistinta

                ' Reset for every effect so a foreign-currency rate from the previous effect is
                ' never reused. 1 applies when the effect currency equals the company currency
                ' after trimming.
                Cambio = 1
                If If(EffettoRiba.Valuta, "").Trim <> If(Login.ValutaAzienda, "").Trim Then
                    Utility.CambioValuta(DBdataRead, Login.ValutaAzienda, If(EffettoRiba.Valuta, "").Trim, NewDataDistinta, 1, Cambio)
                End If


                'inserisco la testata del pagamento
                StatoInvioContabilita = StatoInvioContabilita.NonInviato
                ' An effect already partly sent to accounting gives its payment the Parziale state
                ' instead of NonInviato.
                If (EffettoRiba.Inviato <> 0) Then StatoInvioContabilita = StatoInvioContabilita.Parziale
                ' The returned payment key is stored on the effect by ModificaEffetto, linking the
                ' two records.
                KPagamento = InserisciTestataPagamento(DBdata, DBdataTran, NewDataDistinta, DataDistinta, EffettoRiba.NumeroDoc, EffettoRiba.Cliente, EffettoRiba.Valuta, EffettoRiba.Importo, EffettoRiba.BancaAppoggio, EffettoRiba.Nota, DataDistinta, EffettoRiba.PortafoglioRiba, AnticipoRiba, ChiaveDistinta, "R", StatoInvioContabilita, FunzioniScadenziari.TipoScadenziario.Cliente, 0, Cambio)
                If KPagamento <= 0 Then Throw New Exception("er_InserisciTestataPagamento")

                'Inserisci effetto
                If Not ModificaEffetto(DBdata, DBdataTran, EffettoRiba.Chiave, NewDataDistinta, EffettoRiba.DataDoc, EffettoRiba.NumeroDoc, EffettoRiba.Cliente, EffettoRiba.Valuta, EffettoRiba.Importo, EffettoRiba.BancaAppoggio, EffettoRiba.BancaCliente, EffettoRiba.DataScadenza, KPagamento, EffettoRiba.Nota, EffettoRiba.PortafoglioRiba) Then Throw New Exception("er_ModificaEffetto_" & EffettoRiba.Chiave)


                ' With batch key 0 the receivables were not updated beforehand by
                ' AssegnaDistintaRIBAaEffetti, so they are marked as paid ('P') here.
                If ChiaveDistinta = 0 Then
                    'Sono in emissione di effetti e non di distinta quindi devo fare anche questo update.
                    QS = "UPDATE dt_scad SET PAGAMENTO='P' WHERE CHIAVEEFFETTO=" & EffettoRiba.Chiave
                    CMD = New Odbc.OdbcCommand(QS, DBdata, DBdataTran)
                    ' Exactly one receivable must match the effect; zero or several matching rows
                    ' abort the whole operation.
                    If CMD.ExecuteNonQuery() <> 1 Then Throw New Exception("er_Update_ScadenzeDaEffetto_" & EffettoRiba.Chiave)
                End If
            Next


            'ora sistemo i pagamenti delle fatture
            CMD = New Odbc.OdbcCommand("", DBdata, DBdataTran)
            ' Runs after the loop, so every invoice is recalculated with all the new payments
            ' already written in this transaction.
            QS = "SELECT DISTINCT CHIAVEFATTURA FROM  dt_scad WHERE CHIAVEEFFETTO IN (" & AggiungiParametriElenco(CMD, ElencoEffetti) & ")"
            CMD.CommandText = QS
            Dim DbAdapter As New Odbc.OdbcDataAdapter(CMD)
            Dim ds As New DataTable
            DbAdapter.Fill(ds)

            Dim numerorighe As IEnumerator = ds.Rows.GetEnumerator
            Dim res As New FunzioniElementi(Login)

            While numerorighe.MoveNext
                ' A CHIAVEFATTURA of 0 marks a receivable with no invoice, and there is nothing to
                ' update for it.
                If numerorighe.Current.Item("CHIAVEFATTURA") > 0 Then
                    If Not Me.AggiornaPagamentoFattura(DBdata, DBdataTran, numerorighe.Current.Item("CHIAVEFATTURA"), True, TipoScadenziario.Cliente) Then Throw New Exception("er_AggiornaPagamentoFattura")
                End If
            End While


            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Documentiricevuti"
    '''<summary>
    '''Restituisce il nuovo numero documento per l'effettoriba
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaProssimoContatoreNumeroEffetti(ByVal AnnoContatore As Integer) As String
        ' Runs the counter step in its own transaction, so the number taken is committed at once.
        ' Returns Nothing on failure.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim NuovoNumeroEffetto As String = RecuperaProssimoContatoreNumeroEffetti(DBdata, DBdataTran, AnnoContatore)
            If NuovoNumeroEffetto Is Nothing Then Throw New Exception("er_RecuperaProssimoContatoreNumeroEffetti")

            DBdataTran.Commit()
            DBdata.Close()
            Return NuovoNumeroEffetto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaProssimoContatoreNumeroEffetti(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal AnnoContatore As Integer) As String
        Try
            ' The counter is named EFFETTIRIBA and is kept per company and per year.
            Dim NuovoNumero As Integer = CInt(Utility.GetNextNumber(DBdata, DBdataTran, "EFFETTIRIBA", Login.Azienda, True, True, AnnoContatore, "", "Funzioni Scadenzari").ToString)
            If NuovoNumero <= 0 Then Throw New Exception("er_GetNextNumber")

            ' The format is "E", the year without its first two digits, then the number padded to
            ' four digits. For year 2024 and number 7 this gives "E240007"; larger numbers are not
            ' cut, so 12345 gives "E2412345".
            Dim NewNumeroDoc As String = "E" & AnnoContatore.ToString.Remove(0, 2) & NuovoNumero.ToString.PadLeft(4, "0")
            Return NewNumeroDoc
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Turns a comma-separated list into bound parameters and returns the matching "?,?,?" text.
    ''' Blank items are skipped, so an empty list returns "". Whole numbers are bound as Long. Items
    ''' in single quotes lose their quotes and have doubled quotes collapsed, so "12, 'AB''C', x"
    ''' binds 12, "AB'C" and "x". Parameters are appended after any already on the command, so call
    ''' this at the point in the SQL where its placeholders appear.
    ''' </summary>
    Private Function AggiungiParametriElenco(ByVal Comando As Odbc.OdbcCommand, ByVal Elenco As String) As String
        Dim Segnaposti As New List(Of String)
        For Each Elemento As String In If(Elenco, "").Split(","c)
            Dim Valore As String = Elemento.Trim
            If Valore = "" Then Continue For
            Dim Numero As Long
            If Long.TryParse(Valore, Numero) Then
                ' The @P names only need to be distinct; ODBC binds by position, so order is what
                ' counts.
                Comando.Parameters.AddWithValue("@P" & Segnaposti.Count, Numero)
            Else
                If Valore.Length >= 2 AndAlso Valore.StartsWith("'") AndAlso Valore.EndsWith("'") Then Valore = Valore.Substring(1, Valore.Length - 2).Replace("''", "'")
                Comando.Parameters.AddWithValue("@P" & Segnaposti.Count, Valore)
            End If
            Segnaposti.Add("?")
        Next
        Return String.Join(",", Segnaposti)
    End Function

    ''' <summary>
    ''' Wraps the overload in its own company-database transaction and commits only if the overload
    ''' reports success; otherwise it rolls back and returns False.
    ''' </summary>
    Public Function SettaContatoreNumeroEffetti(ByVal NumeroEffetti As String, ByVal Confermato As Boolean) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not SettaContatoreNumeroEffetti(DBdata, DBdataTran, NumeroEffetti, Confermato) Then Throw New Exception("er_SettaContatoreNumeroEffetti")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

#End Region

End Class
