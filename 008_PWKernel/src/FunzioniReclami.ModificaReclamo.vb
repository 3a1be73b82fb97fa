' Updates complaint rows in dt_reclami and also creates a complaint from a sold order line. Each
' edit operation comes as a pair. The outer overload opens its own connection from
' Login.DBAziendaString, begins a transaction and calls the inner overload, committing when it
' returns True and rolling back when it returns False or throws. The inner overload builds one
' UPDATE string, runs it on the caller's connection and transaction, demands exactly one affected
' row and never commits. Errors are logged through Utility.LogRecord and become False or -1
' instead of propagating, and when UsaDittaNuovo is set every UPDATE is also limited to rows of
' Login.Azienda or rows with no DITTA.
Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.Extensions


Partial Public Class FunzioniReclami

#Region "Creazione Reclamo dalla riga ordine"

    ''' <summary>
    ''' Crea un reclamo da una riga ordine
    ''' </summary>
    ''' <param name="DBdataRead">Connessione a data (non pui essere in transazione)</param>
    ''' <param name="DBdata">Connessione a data (pui essere in transazione)</param>
    ''' <param name="DBdataTran">Transazione in corso</param>
    ''' <param name="NumeroReclamo">Numero reclamo univoco </param>
    ''' <returns></returns>
    ''' <remarks>Non deve mai eseguire commit o rollback</remarks>
    Public Function CreaReclamoDaRigaOrdine(ByVal DBdataRead As OdbcConnection,
                                                   ByVal DBdata As OdbcConnection,
                                                   ByVal DBdataTran As OdbcTransaction,
                                                   ByVal NumeroReclamo As String,
                                                   ByVal DataReclamo As Integer,
                                                   ByVal TipologiaReclamo As Integer,
                                                   ByVal CategoriaDifetto As String,
                                                   ByVal QtaReclamo As Decimal,
                                                   ByVal KrigaDDT As Integer,
                                                   ByVal MotivoReclamo As String,
                                                   ByVal Casistica As String,
                                                   ByVal TipoInstallazione As String,
                                                   ByVal KReclamoPadre As Integer,
                                                   ByVal TipoRitiro As TipoRitiroReclamo,
                                                   ByVal Intestatario As String) As Integer
        ' Returns the key produced by InserisciReclamo, or -1 when any step fails. Lookups go
        ' through DBdataRead, while the garanzia check and the insert go through DBdata inside
        ' DBdataTran. The inserted row therefore becomes permanent only if the caller commits, and
        ' on -1 the caller must roll back.
        Try
            ' Both lookup helpers are built with the current Login, so they read the same company
            ' database the insert writes to.
            Dim FunzDDT As New FunzioniDDTVendita(Login)
            Dim FunzF As New FunzioniFattureVendita(Login)
            Dim RigaDDT As New FunzioniDDTVendita.RigaDDT
            Dim Riga As FunzioniFattureVendita.RigaFattura

            'Verifichiamo se l'ordine  stato evaso tramite una fattura
            Riga = FunzF.RecuperaRigaFatturaVenditaDaKRigaDDT(DBdataRead, KrigaDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' The invoice row is searched by the DDT row key first. Chiave 0 means no invoice row
            ' came back, and only then is the DDT row itself read. When an invoice row exists,
            ' RigaDDT stays as freshly constructed and is never filled from the database.
            If Riga.Chiave = 0 Then
                'Fare un controllo sulla bolla per avere in ingresso il riferimeno alla riga del DDT
                RigaDDT = FunzDDT.RecuperaRigaDDTVendita(DBdataRead, KrigaDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                ' A DDT row key of 0 or below means KrigaDDT matches neither an invoice row nor a
                ' DDT row. The exception lands in the Catch below, so nothing is inserted and the
                ' function returns -1.
                If RigaDDT.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaRigaDDTVendita_" & KrigaDDT)
                End If
            End If

            ' Garanzia starts as NonInGaranzia and is handed to VerificaSeInGaranzia with both
            ' rows, on the transactional connection. Whatever value it holds after that call is
            ' what InserisciReclamo stores.
            Dim Garanzia As GaranziaReclamo = GaranziaReclamo.NonInGaranzia
            VerificaSeInGaranzia(DBdata, DBdataTran, RigaDDT, Riga, Garanzia)

            ' Invoice keys are copied only when positive, so a missing invoice leaves both at 0.
            ' Example: an invoice row with ChiaveFattura 120 and Chiave 845 gives Kfattura 120 and
            ' KrigaFatt 845; no invoice row gives 0 and 0.
            Dim Kfattura As Integer = If(Riga.ChiaveFattura > 0, Riga.ChiaveFattura, 0)
            Dim KrigaFatt As Integer = If(Riga.Chiave > 0, Riga.Chiave, 0)
            ' The DDT header key prefers the one on the invoice row. When that is not positive it
            ' falls back to RigaDDT.ChiaveDDT, which was read from the database only when no
            ' invoice row was found; otherwise it is the value of a freshly constructed RigaDDT.
            Dim KDDT As Integer = If(Riga.ChiaveDDT > 0, Riga.ChiaveDDT, RigaDDT.ChiaveDDT)
            ' The product code follows the same priority as the keys: the invoice row first, and
            ' the DDT row only when no invoice row exists.
            Dim Prodotto As String = If(Riga.Chiave > 0, Riga.Prodotto, RigaDDT.Prodotto)

            'Inseriamo il reclamo
            Dim KAperto As Integer = InserisciReclamo(DBdata, DBdataTran, NumeroReclamo, DataReclamo, TipologiaReclamo, Intestatario,
                                                      Prodotto, QtaReclamo, "", KDDT, KrigaDDT, Kfattura, KrigaFatt, 0, "", 0,
                                                      MotivoReclamo, CategoriaDifetto, Casistica, TipoInstallazione, KReclamoPadre,
                                                      Garanzia, TipoRitiro, "", "")
            ' InserisciReclamo takes its arguments by position. The empty string after QtaReclamo,
            ' the 0, "", 0 group between the invoice keys and MotivoReclamo, and the two trailing
            ' empty strings are fixed values, so any change to its parameter list must be mirrored
            ' here. A result of 0 or below counts as a failed insert.
            If KAperto <= 0 Then
                Throw New Exception("er_InserisciReclamo")
            End If
            ' The new complaint key is returned while DBdataTran is still open, so the caller
            ' decides whether it survives.
            Return KAperto
        Catch ex As Exception
            ' No rollback happens here because the transaction belongs to the caller; the error is
            ' only logged and signalled with -1.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

#End Region

#Region "Modifica Reclamo"

    ''' <summary>
    ''' Modifica la sezione di un reclamo
    ''' </summary>
    ''' <param name="Chiave"></param>
    ''' <param name="NumeroReclamo"></param>
    ''' <param name="DataReclamo"></param>
    ''' <param name="TipologiaReclamo"></param>
    ''' <param name="Elemento"></param>
    ''' <param name="CodiceProdotto"></param>
    ''' <param name="QtaReclamo"></param>
    ''' <param name="SegnalazioneCliente"></param>
    ''' <param name="ChiaveDDT"></param>
    ''' <param name="ChiaveRigaDDt"></param>
    ''' <param name="KFatturaOri"></param>
    ''' <param name="KRigaFattOri"></param>
    ''' <param name="ChiaveLotto"></param>
    ''' <param name="NumeroLotto"></param>
    ''' <param name="DataLotto"></param>
    ''' <param name="Motivo"></param>
    ''' <param name="CategoriaDifetto"></param>
    ''' <param name="Casistica"></param>
    ''' <param name="TipoInstallazione"></param>
    ''' <param name="Garanzia"></param>
    ''' <param name="TipoRitiro"></param>
    ''' <param name="Commento"></param>
    ''' <param name="NumeroReclamoCliente"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModificaReclamo(ByVal Chiave As Integer,
                                           ByVal NumeroReclamo As String,
                                           ByVal DataReclamo As Integer,
                                           ByVal TipologiaReclamo As Integer,
                                           ByVal Elemento As String,
                                           ByVal CodiceProdotto As String,
                                           ByVal QtaReclamo As Decimal,
                                           ByVal SegnalazioneCliente As String,
                                           ByVal ChiaveDDT As Integer,
                                           ByVal ChiaveRigaDDt As Integer,
                                           ByVal KFatturaOri As Integer,
                                           ByVal KRigaFattOri As Integer,
                                           ByVal ChiaveLotto As Integer,
                                           ByVal NumeroLotto As String,
                                           ByVal DataLotto As Integer,
                                           ByVal Motivo As String,
                                           ByVal CategoriaDifetto As String,
                                           ByVal Casistica As String,
                                           ByVal TipoInstallazione As String,
                                           ByVal Garanzia As GaranziaReclamo,
                                           ByVal TipoRitiro As TipoRitiroReclamo,
                                           ByVal Commento As String,
                                           ByVal NumeroReclamoCliente As String) As Boolean

        ' Outer overload. It owns a private connection and transaction, so every call is its own
        ' unit of work and cannot join a transaction the caller already has open. To combine this
        ' edit with other writes, use the overload that takes DBdata and DBdataTran.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            'Selezione DBAzienda
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            'Verifichiamo se il login è già in transazione
            DBdataTran = DBdata.BeginTransaction

            ' A False result is turned into an exception so that rollback and logging happen in
            ' one place, the Catch.
            If Not ModificaReclamo(DBdata, DBdataTran,
                                  Chiave,
                                  NumeroReclamo,
                                  DataReclamo,
                                  TipologiaReclamo,
                                  Elemento,
                                  CodiceProdotto,
                                  QtaReclamo,
                                  SegnalazioneCliente,
                                  ChiaveDDT,
                                  ChiaveRigaDDt,
                                  KFatturaOri,
                                  KRigaFattOri,
                                  ChiaveLotto,
                                  NumeroLotto,
                                  DataLotto,
                                  Motivo,
                                  CategoriaDifetto,
                                  Casistica,
                                  TipoInstallazione,
                                  Garanzia, TipoRitiro,
                                  Commento,
                                  NumeroReclamoCliente) Then
                Throw New Exception("Er_ModificaReclamo_" & Chiave)
            Else
                ' Commit must come before Close, since closing a connection ends its pending
                ' transaction without committing it.
                DBdataTran.Commit()
                DBdata.Close()
                Return True
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBdataTran is still Nothing when Open or BeginTransaction fails. In that case there
            ' is nothing to roll back, and the check avoids a null dereference inside the Catch.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            ' Runs on every path, including the successful one where the connection is already
            ' closed, hence the state check.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Modifica la sezione di un reclamo
    ''' </summary>
    ''' <param name="Chiave"></param>
    ''' <param name="NumeroReclamo"></param>
    ''' <param name="DataReclamo"></param>
    ''' <param name="TipologiaReclamo"></param>
    ''' <param name="Elemento"></param>
    ''' <param name="CodiceProdotto"></param>
    ''' <param name="QtaReclamo"></param>
    ''' <param name="SegnalazioneCliente"></param>
    ''' <param name="ChiaveDDT"></param>
    ''' <param name="ChiaveRigaDDt"></param>
    ''' <param name="KFatturaOri"></param>
    ''' <param name="KRigaFattOri"></param>
    ''' <param name="ChiaveLotto"></param>
    ''' <param name="NumeroLotto"></param>
    ''' <param name="DataLotto"></param>
    ''' <param name="Motivo"></param>
    ''' <param name="CategoriaDifetto"></param>
    ''' <param name="Casistica"></param>
    ''' <param name="TipoInstallazione"></param>
    ''' <param name="Garanzia"></param>
    ''' <param name="TipoRitiro"></param>
    ''' <param name="Commento"></param>
    ''' <param name="NumeroReclamoCliente"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModificaReclamo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                           ByVal Chiave As Integer,
                                           ByVal NumeroReclamo As String,
                                           ByVal DataReclamo As Integer,
                                           ByVal TipologiaReclamo As Integer,
                                           ByVal Elemento As String,
                                           ByVal CodiceProdotto As String,
                                           ByVal QtaReclamo As Decimal,
                                           ByVal SegnalazioneCliente As String,
                                           ByVal ChiaveDDT As Integer,
                                           ByVal ChiaveRigaDDt As Integer,
                                           ByVal KFatturaOri As Integer,
                                           ByVal KRigaFattOri As Integer,
                                           ByVal ChiaveLotto As Integer,
                                           ByVal NumeroLotto As String,
                                           ByVal DataLotto As Integer,
                                           ByVal Motivo As String,
                                           ByVal CategoriaDifetto As String,
                                           ByVal Casistica As String,
                                           ByVal TipoInstallazione As String,
                                           ByVal Garanzia As GaranziaReclamo,
                                           ByVal TipoRitiro As TipoRitiroReclamo,
                                           ByVal Commento As String,
                                           ByVal NumeroReclamoCliente As String) As Boolean

        Dim Stringa As String
        Dim Comando As OdbcCommand

        ' Inner overload. It rewrites every editable column of the complaint inside the caller's
        ' transaction and never commits or rolls back. After logging, it returns False when the
        ' record cannot be read, when the UPDATE does not touch exactly one row, or when the
        ' tipologia-change step fails.
        Try
            ' The current record is read inside the same transaction before the UPDATE. This stops
            ' early when Chiave does not exist (key 0 or below) and keeps the old TipologiaReclamo
            ' for the comparison after the UPDATE.
            Dim Reclamo As Reclamo = RecuperaReclamo(DBdata, DBdataTran, Chiave)
            If Reclamo.Chiave <= 0 Then Throw New Exception("er_recuperareclamo_" & Chiave)

            'Stringa di UPDATE
            Stringa = "UPDATE dt_reclami SET"
            ' Audit columns: the timestamp comes from the database server, and the user and
            ' program come from Login. Every UPDATE in this file sets these three.
            Stringa += " PWDATA=CURRENT_TIMESTAMP,"
            Stringa += " PWUTENTE='" & Login.Utente & "',"
            Stringa += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' Free-text columns go through Utility.ValidateString with MatchType.RigaCampo before
            ' being quoted. SEGNALAZIONECLIENTE uses MatchType.TextaCampo, while COMMENTO and
            ' NRECLAMOCLIE use Utility.ValidateSQL instead.
            Stringa += " NUMERORECLAMO='" & Utility.ValidateString(NumeroReclamo, TelnoVan.TelnoVan.MatchType.RigaCampo) & "',"
            Stringa += " DATARECLAMO=" & DataReclamo & ","
            Stringa += " TIPOLOGIARECLAMO=" & TipologiaReclamo & ","
            Stringa += " ELEMENTO='" & Utility.ValidateString(Elemento, TelnoVan.TelnoVan.MatchType.RigaCampo) & "',"
            Stringa += " CODICEPRODOTTO='" & Utility.ValidateString(CodiceProdotto, TelnoVan.TelnoVan.MatchType.RigaCampo) & "',"
            ' The quantity is rounded to 6 decimals and any comma becomes a dot, so a culture with
            ' comma decimals still yields a SQL numeric literal. Example: 2.1234567 rounds to
            ' 2.123457, may print as 2,123457, and is written as 2.123457. The other updates in
            ' this file use ToSql(6) for decimals.
            Stringa += " QUANTITARECLAMO=" & Math.Round(QtaReclamo, 6).ToString.Replace(",", ".") & ","
            ' Only SegnalazioneCliente is null-coalesced in this statement: Nothing becomes an
            ' empty string before validation.
            Stringa += " SEGNALAZIONECLIENTE='" & Utility.ValidateString(If(SegnalazioneCliente, ""), TelnoVan.TelnoVan.MatchType.TextaCampo) & "',"
            Stringa += " CHIAVEDDT=" & ChiaveDDT & ","
            Stringa += " CHIAVERIGADDT=" & ChiaveRigaDDt & ","
            Stringa += " KFATTORI=" & KFatturaOri & ","
            Stringa += " KRIGAFATTORI=" & KRigaFattOri & ","
            Stringa += " CHIAVELOTTO=" & ChiaveLotto & ","
            Stringa += " NUMEROLOTTO='" & Utility.ValidateString(NumeroLotto, TelnoVan.TelnoVan.MatchType.RigaCampo) & "',"
            Stringa += " DATALOTTO=" & DataLotto & ","
            ' Saving any section of the complaint clears ARCHIVIATO. The two quantity-only updates
            ' below leave it untouched.
            Stringa += " ARCHIVIATO=0,"
            Stringa += " MOTIVO='" & Utility.ValidateString(Motivo, TelnoVan.TelnoVan.MatchType.RigaCampo) & "',"
            Stringa += " CATEGORIADIFETTO='" & Utility.ValidateString(CategoriaDifetto, TelnoVan.TelnoVan.MatchType.RigaCampo) & "',"
            Stringa += " CASISTICA='" & Utility.ValidateString(Casistica, TelnoVan.TelnoVan.MatchType.RigaCampo) & "',"
            Stringa += " TIPOINSTALL='" & Utility.ValidateString(TipoInstallazione, TelnoVan.TelnoVan.MatchType.RigaCampo) & "',"
            ' The enum values are concatenated as their numbers, so GARANZIA and TIPORITIRO hold
            ' the underlying integers.
            Stringa += " GARANZIA=" & Garanzia & ","
            Stringa += " TIPORITIRO=" & TipoRitiro & ","
            Stringa += " COMMENTO='" & Utility.ValidateSQL(Commento) & "',"
            Stringa += " NRECLAMOCLIE='" & Utility.ValidateSQL(NumeroReclamoCliente) & "'"
            ' The WHERE uses the key of the record just read, which equals Chiave once the
            ' existence check has passed.
            Stringa += " WHERE CHIAVE=" & Reclamo.Chiave
            ' With UsaDittaNuovo the row must also belong to Login.Azienda or have DITTA NULL or
            ' empty. A row of another company is then not matched, the count check below fails,
            ' and the edit is reported as failed.
            If UsaDittaNuovo Then Stringa += " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"

            Comando = New OdbcCommand(Stringa, DBdata, DBdataTran)
            ' Exactly one affected row is required. Zero means the row is gone or filtered out by
            ' DITTA; more than one would mean CHIAVE is not unique. Both cases throw and lead to
            ' False.
            If Comando.ExecuteNonQuery <> 1 Then Throw New Exception("er_modifica_dt_reclami_" & Reclamo.Chiave)

            ' Compared against the value read before the UPDATE, so the comment header is
            ' rewritten only on an actual change. Example: stored 2 and requested 5 calls
            ' ModificaTestataCommentiCambioTipologia with 2 and 5, while requested 2 skips it. If
            ' that call fails the method returns False, and the outer overload then rolls back the
            ' UPDATE as well.
            If Reclamo.TipologiaReclamo <> TipologiaReclamo Then
                If Not ModificaTestataCommentiCambioTipologia(DBdata, DBdataTran, Reclamo, Reclamo.TipologiaReclamo, TipologiaReclamo) Then
                    Throw New Exception("er_ModificaTestataCommentiCambioTipologia_" & Reclamo.Chiave)
                End If
            End If

            Return True
        Catch ex As Exception
            ' Returns False without rolling back, because the transaction is the caller's.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#Region "Quantit"

    ''' <summary>
    ''' Modifica solo la quantit del reclamo
    ''' </summary>
    ''' <param name="Chiave"></param>
    ''' <param name="QtaReclamo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModificaQtaReclamo(ByVal Chiave As Integer,
                                           ByVal QtaReclamo As Decimal) As Boolean

        ' Same open, begin, delegate, then commit or roll back sequence as the outer
        ' ModificaReclamo, applied to the quantity column alone.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            'Selezione DBAzienda
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            'Verifichiamo se il login  gi in transazione
            DBdataTran = DBdata.BeginTransaction

            ' The key is appended to the message so the log entry identifies which complaint
            ' failed.
            If Not ModificaQtaReclamo(DBdata, DBdataTran, Chiave, QtaReclamo) Then
                Throw New Exception("er_ModificaQtaReclamo_" & Chiave)
            Else
                DBdataTran.Commit()
                DBdata.Close()
                Return True
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Modifica solo la quantit del reclamo
    ''' </summary>
    ''' <param name="Chiave"></param>
    ''' <param name="QtaReclamo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModificaQtaReclamo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                           ByVal Chiave As Integer,
                                           ByVal QtaReclamo As Decimal) As Boolean

        Dim Stringa As String
        Dim Comando As OdbcCommand

        ' Updates only QUANTITARECLAMO and the audit columns. Unlike ModificaReclamo it does not
        ' read the record first, so a missing key is detected solely by the row count, and
        ' ARCHIVIATO is left as it is.
        Try
            'Stringa di UPDATE
            Stringa = "UPDATE dt_reclami SET"
            Stringa += " PWDATA=CURRENT_TIMESTAMP,"
            Stringa += " PWUTENTE='" & Login.Utente & "',"
            Stringa += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' ToSql(6) from the imported TelnoVan.Extensions produces the numeric text. It is the
            ' only value set besides the audit columns, so it carries no trailing comma before
            ' WHERE.
            Stringa += " QUANTITARECLAMO=" & QtaReclamo.ToSql(6)
            Stringa += " WHERE CHIAVE=" & Chiave
            If UsaDittaNuovo Then Stringa += " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"

            Comando = New OdbcCommand(Stringa, DBdata, DBdataTran)
            ' Zero rows, whether from a missing key or the DITTA filter, throws and returns False.
            If Comando.ExecuteNonQuery <> 1 Then Throw New Exception("er_modifica_dt_reclami_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Modifica i valori di quantit tra le due tabelle e porta la riga nella storicizzata
    ''' </summary>
    ''' <param name="Chiave"></param>
    ''' <param name="QtaDifettosi"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModificaQtaDifettosiReclamo(ByVal Chiave As Integer,
                                           ByVal QtaDifettosi As Decimal) As Boolean

        ' Transactional wrapper for the defective-quantity update. The inner overload writes only
        ' QTADIFETTOSI and the audit columns of dt_reclami, on a single connection.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            'Selezione DBAzienda
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            'Verifichiamo se il login  gi in transazione
            DBdataTran = DBdata.BeginTransaction

            If Not ModificaQtaDifettosiReclamo(DBdata, DBdataTran,
                                  Chiave,
                                  QtaDifettosi) Then
                Throw New Exception("er_ModificaQtaDifettosiReclamo_" & Chiave)
            Else
                DBdataTran.Commit()
                DBdata.Close()
                Return True
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Modifica i valori di quantit tra le due tabelle e porta la riga nella storicizzata
    ''' </summary>
    ''' <param name="Chiave"></param>
    ''' <param name="QtaDifettosi"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModificaQtaDifettosiReclamo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                           ByVal Chiave As Integer,
                                           ByVal QtaDifettosi As Decimal) As Boolean

        Dim Stringa As String
        Dim Comando As OdbcCommand

        ' Same shape as the inner ModificaQtaReclamo: no preliminary read, one UPDATE, exactly one
        ' row expected, ARCHIVIATO untouched.
        Try
            'Stringa di UPDATE
            Stringa = "UPDATE dt_reclami SET"
            Stringa += " PWDATA=CURRENT_TIMESTAMP,"
            Stringa += " PWUTENTE='" & Login.Utente & "',"
            Stringa += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' ModificaSezQualita also writes this column, so whichever of the two runs last sets
            ' the stored value.
            Stringa += " QTADIFETTOSI=" & QtaDifettosi.ToSql(6)
            Stringa += " WHERE CHIAVE=" & Chiave
            If UsaDittaNuovo Then Stringa += " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"

            Comando = New OdbcCommand(Stringa, DBdata, DBdataTran)
            If Comando.ExecuteNonQuery <> 1 Then Throw New Exception("er_modifica_dt_reclami_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region "Qualit"

    ''' <summary>
    ''' Transactional wrapper for saving the quality-analysis section. It opens a dedicated
    ''' connection, runs the inner overload in a new transaction, and commits only when that returns
    ''' True.
    ''' </summary>
    Public Function ModificaSezQualita(ByVal Chiave As Integer,
                                        ByVal DescAnalisi As String,
                                        ByVal DataAnalisi As Integer,
                                        ByVal UserAnalisi As String,
                                        ByVal Esito As String,
                                        ByVal CodiceCausa As String,
                                        ByVal DettaglioCausa As String,
                                        ByVal Responsabilita As String,
                                        ByVal QtaDifettosi As Decimal,
                                        ByVal NumeroLotto As String,
                                        ByVal NumAzCorr As String,
                                        ByVal DataAzCorr As Integer,
                                        ByVal TipoAnalisi As TipoAnalisi,
                                        ByVal OreAnalisi As Decimal,
                                        ByVal CodTipologia As String,
                                        ByVal Rotazione As String,
                                        ByVal Collegamento As String,
                                        ByVal Riprogrammazione As String,
                                        ByVal Allarme As String,
                                        ByVal Funzionamento As String,
                                        ByVal Test As String,
                                        ByVal Garanzia As GaranziaReclamo) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            'Selezione DBAzienda
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            'Verifichiamo se il login  gi in transazione
            DBdataTran = DBdata.BeginTransaction

            ' Arguments are passed on in the same order as the inner signature. Most are strings,
            ' so two swapped neighbours would still compile.
            If Not ModificaSezQualita(DBdata, DBdataTran, Chiave, DescAnalisi, DataAnalisi, UserAnalisi, Esito, CodiceCausa,
                                      DettaglioCausa, Responsabilita, QtaDifettosi, NumeroLotto, NumAzCorr, DataAzCorr,
                                      TipoAnalisi, OreAnalisi, CodTipologia, Rotazione, Collegamento, Riprogrammazione,
                                      Allarme, Funzionamento, Test, Garanzia) Then
                Throw New Exception("Er_ModificaSezQualita_" & Chiave)
            Else
                DBdataTran.Commit()
                DBdata.Close()
                Return True
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Modifica la sezione di un reclamo
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModificaSezQualita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                       ByVal Chiave As Integer,
                                       ByVal DescAnalisi As String,
                                       ByVal DataAnalisi As Integer,
                                       ByVal UserAnalisi As String,
                                       ByVal Esito As String,
                                       ByVal CodiceCausa As String,
                                       ByVal DettaglioCausa As String,
                                       ByVal Responsabilita As String,
                                       ByVal QtaDifettosi As Decimal,
                                       ByVal NumeroLotto As String,
                                       ByVal NumAzCorr As String,
                                       ByVal DataAzCorr As Integer,
                                       ByVal TipoAnalisi As TipoAnalisi,
                                       ByVal OreAnalisi As Decimal,
                                       ByVal CodTipologia As String,
                                       ByVal Rotazione As String,
                                       ByVal Collegamento As String,
                                       ByVal Riprogrammazione As String,
                                       ByVal Allarme As String,
                                       ByVal Funzionamento As String,
                                       ByVal Test As String,
                                       ByVal Garanzia As GaranziaReclamo) As Boolean

        Dim Stringa As String
        Dim Comando As OdbcCommand

        ' Inner overload for the quality section. Besides the analysis fields it also rewrites
        ' TIPOLOGIARECLAMO, GARANZIA and QTADIFETTOSI and resets ARCHIVIATO, all inside the
        ' caller's transaction.
        Try
            ' Read before the UPDATE for the existence check and to keep the old tipologia for the
            ' comparison below.
            Dim Reclamo As Reclamo = RecuperaReclamo(DBdata, DBdataTran, Chiave)
            If Reclamo.Chiave <= 0 Then Throw New Exception("er_RecuperaReclamo_" & Chiave)

            'Stringa di UPDATE
            Stringa = "UPDATE dt_reclami SET"
            Stringa += " PWDATA=CURRENT_TIMESTAMP,"
            Stringa += " PWUTENTE='" & Login.Utente & "',"
            Stringa += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' CodTipologia arrives as a string and is converted with CInt. A value that is not
            ' numeric throws before the command runs, so nothing is written and the method returns
            ' False.
            Stringa += " TIPOLOGIARECLAMO=" & CInt(CodTipologia) & ","
            Stringa += " GARANZIA=" & Garanzia & ","
            Stringa += " TIPOANALISI=" & TipoAnalisi & ","
            ' Text fields are null-coalesced to empty before ValidateString, so Nothing is stored
            ' as an empty string. ESITO alone goes through ValidateSQL without that coalescing.
            Stringa += " DESCANALISI='" & Utility.ValidateString(If(DescAnalisi, ""), TelnoVan.TelnoVan.MatchType.RigaCampo) & "',"
            Stringa += " DATAANALISI=" & DataAnalisi & ","
            Stringa += " USERANALISI='" & Utility.ValidateString(If(UserAnalisi, ""), TelnoVan.TelnoVan.MatchType.RigaCampo) & "',"
            Stringa += " ESITO='" & Utility.ValidateSQL(Esito) & "',"
            Stringa += " CODICECAUSA='" & Utility.ValidateString(If(CodiceCausa, ""), TelnoVan.TelnoVan.MatchType.RigaCampo) & "',"
            Stringa += " DETTAGLIOCAUSA='" & Utility.ValidateString(If(DettaglioCausa, ""), TelnoVan.TelnoVan.MatchType.RigaCampo) & "',"
            Stringa += " RESPONSABILITA='" & Utility.ValidateString(If(Responsabilita, ""), TelnoVan.TelnoVan.MatchType.RigaCampo) & "',"
            Stringa += " ARCHIVIATO=0,"
            Stringa += " QTADIFETTOSI=" & QtaDifettosi.ToSql(6) & ","
            Stringa += " NUMEROLOTTO='" & Utility.ValidateString(If(NumeroLotto, ""), TelnoVan.TelnoVan.MatchType.RigaCampo) & "',"
            Stringa += " NUMAZCORR='" & Utility.ValidateString(If(NumAzCorr, ""), TelnoVan.TelnoVan.MatchType.RigaCampo) & "',"
            Stringa += " DATAAZCORR=" & DataAzCorr & ","
            ' The hours of analysis, like the defective quantity above, are written with ToSql(6).
            Stringa += " OREANALISI=" & OreAnalisi.ToSql(6) & ","
            Stringa += " ROTAZIONEMANUALE='" & Utility.ValidateString(If(Rotazione, ""), TelnoVan.TelnoVan.MatchType.RigaCampo) & "',"
            Stringa += " COLLEGAMENTOOFFLINE='" & Utility.ValidateString(If(Collegamento, ""), TelnoVan.TelnoVan.MatchType.RigaCampo) & "',"
            Stringa += " RIPROGRAMMAZIONE='" & Utility.ValidateString(If(Riprogrammazione, ""), TelnoVan.TelnoVan.MatchType.RigaCampo) & "',"
            Stringa += " ALLARME='" & Utility.ValidateString(If(Allarme, ""), TelnoVan.TelnoVan.MatchType.RigaCampo) & "',"
            Stringa += " FUNZIONAMENTO='" & Utility.ValidateString(If(Funzionamento, ""), TelnoVan.TelnoVan.MatchType.RigaCampo) & "',"
            Stringa += " TESTANALISI='" & Utility.ValidateString(If(Test, ""), TelnoVan.TelnoVan.MatchType.RigaCampo) & "'"
            Stringa += " WHERE CHIAVE=" & Chiave
            If UsaDittaNuovo Then Stringa += " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"

            Comando = New OdbcCommand(Stringa, DBdata, DBdataTran)
            If Comando.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaSezQualita_" & Chiave)

            ' The stored Integer tipologia is compared with the string CodTipologia through
            ' implicit conversion. Stored 3 and CodTipologia "3" count as equal, so the header is
            ' left alone. A real change triggers the same comment-header update as in
            ' ModificaReclamo, in the same transaction.
            If Reclamo.TipologiaReclamo <> CodTipologia Then
                If Not ModificaTestataCommentiCambioTipologia(DBdata, DBdataTran, Reclamo, Reclamo.TipologiaReclamo, CodTipologia) Then
                    Throw New Exception("er_ModificaTestataCommentiCambioTipologia_" & Reclamo.Chiave)
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region "Componenti"

    ''' <summary>
    ''' Transactional wrapper for the components section. Its failure message reuses the
    ''' Er_ModificaSezQualita_ prefix, so log entries from this path carry the quality-section
    ''' label.
    ''' </summary>
    Public Function ModificaSezComponenti(ByVal Chiave As Integer,
                                            ByVal MagaDestComponenti As String) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            'Selezione DBAzienda
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            'Verifichiamo se il login  gi in transazione
            DBdataTran = DBdata.BeginTransaction

            If Not ModificaSezComponenti(DBdata, DBdataTran, Chiave, MagaDestComponenti) Then
                Throw New Exception("Er_ModificaSezQualita_" & Chiave)
            Else
                DBdataTran.Commit()
                DBdata.Close()
                Return True
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inner overload: sets MAGADESTCOMPONENTI, resets ARCHIVIATO and updates the audit columns,
    ''' inside the caller's transaction, with the same DITTA filter and single-row check as the
    ''' other updates.
    ''' </summary>
    Public Function ModificaSezComponenti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                              ByVal Chiave As Integer,
                                              ByVal MagaDestComponenti As String) As Boolean

        Dim Stringa As String
        Dim Comando As OdbcCommand

        Try
            ' The record is read only to reject a missing key before the UPDATE; none of its
            ' values are used afterwards.
            Dim Reclamo As Reclamo = RecuperaReclamo(DBdata, DBdataTran, Chiave)
            If Reclamo.Chiave <= 0 Then Throw New Exception("er_RecuperaReclamo_" & Chiave)

            'Stringa di UPDATE
            Stringa = "UPDATE dt_reclami SET"
            Stringa += " PWDATA=CURRENT_TIMESTAMP,"
            Stringa += " PWUTENTE='" & Login.Utente & "',"
            Stringa += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Stringa += " ARCHIVIATO=0,"
            Stringa += " MAGADESTCOMPONENTI='" & Utility.ValidateString(If(MagaDestComponenti, ""), TelnoVan.TelnoVan.MatchType.RigaCampo) & "'"
            Stringa += " WHERE CHIAVE=" & Chiave
            If UsaDittaNuovo Then Stringa += " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"

            Comando = New OdbcCommand(Stringa, DBdata, DBdataTran)
            ' This exception text also carries the er_ModificaSezQualita_ prefix.
            If Comando.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaSezQualita_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region "Suddivisione reclamo"


    ''' <summary>
    ''' Duplica la riga di reclamo per suddivisione
    ''' </summary>
    ''' <returns>Valore negativo in caso di errore</returns>
    ''' <remarks></remarks>
    Public Function SuddividiReclamo(ByVal KReclamoPadre As Integer,
                              ByVal NumeroReclamo As String,
                              ByVal DataReclamo As Integer,
                              ByVal TipologiaReclamo As Integer,
                              ByVal Elemento As String,
                              ByVal CodiceProdotto As String,
                              ByVal QtaReclamo As Decimal,
                              ByVal SegnalazioneCliente As String,
                              ByVal ChiaveDDT As Integer,
                              ByVal ChiaveRigaDDT As Integer,
                              ByVal KFattOri As Integer,
                              ByVal KRigaFattOri As Integer,
                              ByVal ChiaveLotto As Integer,
                              ByVal NumeroLotto As String,
                              ByVal DataLotto As Integer,
                              ByVal Motivo As String,
                              ByVal CategoriaDifetto As String,
                              ByVal Casistica As String,
                              ByVal TipoInstallazione As String,
                              ByVal Garanzia As GaranziaReclamo,
                              ByVal TipoRitiro As TipoRitiroReclamo) As Integer
        ' Outer overload of the split. It opens three connections: DBdata with no transaction,
        ' DBdataRead holding DBdataTran, and DBArchivio holding DBArchivioTran. All five objects
        ' go to the inner SuddividiReclamo, which returns the new complaint key or a value of 0 or
        ' below.
        Dim DBdata As OdbcConnection = New OdbcConnection()
        Dim DBdataRead As OdbcConnection = New OdbcConnection()
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBArchivio As OdbcConnection = New OdbcConnection()
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            'Selezione DBAzienda
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            'Selezione DBAzienda
            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()

            ' The company transaction is begun on DBdataRead, not on DBdata, so only commands run
            ' on DBdataRead with DBdataTran are covered by the commit and rollback below.
            DBdataTran = DBdataRead.BeginTransaction

            'Selezione DBArchivio
            DBArchivio.ConnectionString = Login.DBArchivioString
            ' The archive database gets its own connection and transaction. The two commits below
            ' are separate steps, so they are not atomic with each other.
            DBArchivio.Open()

            'Inizio transazione
            DBArchivioTran = DBArchivio.BeginTransaction

            Dim KAperto As Integer = SuddividiReclamo(DBdata, DBdataRead, DBdataTran, DBArchivio, DBArchivioTran,
                                                      KReclamoPadre,
                                                      NumeroReclamo,
                                                      DataReclamo,
                                                      TipologiaReclamo,
                                                      Elemento,
                                                      CodiceProdotto,
                                                      QtaReclamo,
                                                      SegnalazioneCliente,
                                                      ChiaveDDT,
                                                      ChiaveRigaDDT,
                                                      KFattOri,
                                                      KRigaFattOri,
                                                      ChiaveLotto,
                                                      NumeroLotto,
                                                      DataLotto,
                                                      Motivo,
                                                      CategoriaDifetto,
                                                      Casistica,
                                                      TipoInstallazione,
                                                      Garanzia, TipoRitiro)
            ' A key of 0 or below counts as failure, and both transactions are rolled back in the
            ' Catch.
            If KAperto <= 0 Then
                Throw New Exception("er_SuddividiReclamo")
            End If

            ' The company transaction is committed first and then set to Nothing. If the archive
            ' commit then fails, the Catch does not try to roll back an already committed
            ' transaction: the company changes stay and only the archive work is rolled back.
            DBdataTran.Commit()
            DBdataTran = Nothing
            DBdataRead.Close()
            DBdata.Close()

            DBArchivioTran.Commit()
            DBArchivio.Close()

            ' Returns the new key only after both commits have succeeded.
            Return KAperto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Each transaction is rolled back only if it was begun and, for the company one, not
            ' yet committed.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Return -1
        Finally
            ' Each connection is closed independently, so a failure at any point leaves none of
            ' the three open.
            If DBdataRead.State <> ConnectionState.Closed Then
                DBdataRead.Close()
            End If
            If DBArchivio.State <> ConnectionState.Closed Then
                DBArchivio.Close()
            End If
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If

        End Try
    End Function

#End Region

#End Region

End Class
