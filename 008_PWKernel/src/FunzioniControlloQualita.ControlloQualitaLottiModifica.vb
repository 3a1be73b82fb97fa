' Manages lot quality-control records in table dt_lotti_co: inserting, updating, confirming,
' checking whether a record can be deleted, and deleting it. Most operations come as a pair of
' overloads. The outer overload opens a connection from Login.DBAziendaString, starts a
' transaction, calls the overload that takes the connection and transaction, commits on success
' and rolls back on any exception. The inner overloads log errors and return a failure value
' instead of throwing, so a caller can chain them inside its own transaction. Insertion passes
' from the outer overload through the idempotent overload to InserisciControlloQualitaLotti_Dati,
' which draws a progressive number, writes the row and saves the number.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniControlloQualita

#Region "Controllo Lotti"

    ''' <summary>
    ''' Inserisce un controllo qualità per il lotto
    ''' </summary>
    ''' <returns>Chiave inserita in caso di successo, 0 in caso di errore</returns>
    ''' <remarks></remarks>
    Public Function InserisciControlloQualitaLotti(ByVal ChiaveTestataLotto As Integer, ByVal ChiaveLottoGiacenze As Integer, ByVal DataControllo As Integer,
                                     ByVal Descrizione As String, ByVal FaseControllo As String, ByVal LivelloIspezione As String, ByVal AQL As Decimal,
                                     ByVal QuantitaLotto As Decimal, ByVal QuantitaDaControllare As Decimal, ByVal MagazzinoDestinazione As String,
                                     ByVal TipoControllo As TipoControllo, ByVal pianoIspezione As PianoIspezione, ByVal Nota As String) As Integer
        ' The connection is created outside the Try so the Finally block can check its state even
        ' when Open throws.
        Dim DBdata As New OdbcConnection
        ' Stays Nothing until BeginTransaction succeeds, so the Catch rolls back only when a
        ' transaction was actually started.
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            'Apre tutte le connessioni
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            ' Every write made by the inner overload, including the counter update, uses this
            ' transaction, so they all commit or roll back together.
            DBdataTran = DBdata.BeginTransaction

            'INSERISCO
            Dim ris As Integer = Me.InserisciControlloQualitaLotti(DBdata, DBdataTran, ChiaveTestataLotto, ChiaveLottoGiacenze, DataControllo, Descrizione, FaseControllo,
                                     LivelloIspezione, AQL, QuantitaLotto, QuantitaDaControllare, MagazzinoDestinazione,
                                     TipoControllo, pianoIspezione, Nota)
            ' The inner overload returns 0 on any failure. Throwing here sends control to the
            ' Catch, which rolls back whatever was already written.
            If ris <= 0 Then
                Throw New Exception("er_InserisciControlloQualitaLotti")
            End If

            ' The commit is reached only after a positive key has come back, so a caller never
            ' receives a key for an uncommitted row.
            DBdataTran.Commit()
            DBdata.Close()
            Return ris
        Catch Err As Exception
            ' Rolls back only when BeginTransaction has already run. A failure in Open or in the
            ' connection string leaves nothing to undo.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(Err, Me.Login.Utente)
            Return 0
        Finally
            ' Covers the error path. On success the connection was already closed before Return,
            ' and this check avoids a second Close.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserisce un controllo qualità per il lotto in via idempotente
    ''' </summary>
    ''' <returns>Chiave inserita in caso di successo, 0 in caso di errore</returns>
    ''' <remarks></remarks>
    Public Function InserisciControlloQualitaLotti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTestataLotto As Integer, ByVal ChiaveLottoGiacenze As Integer, ByVal DataControllo As Integer,
                                     ByVal Descrizione As String, ByVal FaseControllo As String, ByVal LivelloIspezione As String, ByVal AQL As Decimal,
                                     ByVal QuantitaLotto As Decimal, ByVal QuantitaDaControllare As Decimal, ByVal MagazzinoDestinazione As String,
                                     ByVal TipoControllo As TipoControllo, ByVal pianoIspezione As PianoIspezione, ByVal Nota As String) As Integer
        ' Does not commit or roll back, because the caller owns the transaction. A new record gets
        ' zeroed result quantities, empty esito, osservazione, azione and dipendente, and the
        ' NonConfermato state. Only the lot data, AQL and quantities come from the caller.
        Try
            '1. INSERISCO CON IDEMPOTENZA
            Dim ris As Integer = InserisciControlloQualitaLotti_Dati(DBdata, DBdataTran, ChiaveTestataLotto, ChiaveLottoGiacenze, DataControllo, Descrizione, FaseControllo,
                                     LivelloIspezione, AQL, QuantitaLotto, QuantitaDaControllare, 0, 0, 0, 0, "", "", "", "", MagazzinoDestinazione,
                                     StatoControlloQualitaLotti.NonConfermato, "", TipoControllo, pianoIspezione, Nota)
            ' InserisciControlloQualitaLotti_Dati returns -1 on failure. Any non-positive value is
            ' turned into an exception so it can be logged here.
            If ris <= 0 Then
                Throw New Exception("er_InserisciControlloQualitaLotti_Dati")
            End If

            ' A positive value is the CHIAVE of the new dt_lotti_co row.
            Return ris
        Catch Err As Exception
            Utility.LogRecord(Err, Me.Login.Utente)
            ' Returns 0 rather than -1, so callers of both insert overloads only need to test for
            ' values of 0 or less.
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Inserisce i dati dell'controllo qualità per il lotto (Tabella dt_lotti_co)
    ''' </summary>
    ''' <returns>Chiave inserita in caso di successo, -1 in caso di errore</returns>
    ''' <remarks></remarks>
    Public Function InserisciControlloQualitaLotti_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                        ByVal ChiaveTestataLotto As Integer, ByVal ChiaveLottoGiacenze As Integer, ByVal DataControllo As Integer,
                                                        ByVal Descrizione As String, ByVal FaseControllo As String, ByVal LivelloIspezione As String, ByVal AQL As Decimal,
                                                        ByVal QuantitaLotto As Decimal, ByVal QuantitaDaControllare As Decimal, ByVal QuantitaControllata As Decimal,
                                                        ByVal QuantitaDifettosa As Decimal, ByVal PercDifetti As Decimal, ByVal Respinti As Decimal, ByVal CodiceEsito As String, ByVal Osservazione As String, ByVal NotaOsservazione As String,
                                                        ByVal Azione As String, ByVal MagazzinoDestinazione As String, ByVal StatoControllo As StatoControlloQualitaLotti,
                                                        ByVal Dipendente As String, ByVal TipoControllo As TipoControllo, ByVal pianoIspezione As PianoIspezione, ByVal Nota As String) As Integer
        ' The number comes from the "NUMEROCONTROLLO" counter for the company, scoped by the first
        ' four characters of DataControllo. For a DataControllo of 12345678 the scope is "1234".
        Try
            'RECUPERO IL NUMERO
            Dim Numero As String = Me.Utility.GetNextNumber(DBdata, DBdataTran, "NUMEROCONTROLLO", Me.Login.Azienda, True, True, DataControllo.ToString.Substring(0, 4), "", "Funzioni Controllo Qualità").ToString
            ' Numero is a string here and is converted for the comparison. A counter value of zero
            ' or less aborts the insert before anything is written.
            If Numero <= 0 Then
                Throw New Exception("er_GetNextNumber")
            End If
            ' Builds the control number from characters 3-4 of DataControllo followed by the
            ' counter padded to four digits. Example: DataControllo 12345678 with counter 7 gives
            ' "34" & "0007" = "340007". PadLeft never truncates, so counter 12345 gives "3412345".
            Dim NumeroControllo As String = DataControllo.ToString.Substring(2, 2) & Numero.ToString.PadLeft(4, "0")

            'Verifico l'esito
            Dim objEsito As New EsitoControlloQualita
            ' The outcome code is optional. A blank code leaves objEsito empty, so ESITO is
            ' written as ''. A non-blank code must match an existing outcome or the insert is
            ' aborted.
            If (CodiceEsito & "").Trim <> "" Then
                objEsito = Me.RecuperaEsitoControlloQualita(DBdata, DBdataTran, CodiceEsito)
                If (objEsito.Codice & "").Trim = "" Then
                    Throw New Exception("er_RecuperaEsitoControlloQualita")
                End If
            End If

            'INSERISCO
            Dim sSQL As String
            ' The column order here must match the value order built below, one value per column,
            ' in exactly this sequence.
            sSQL = "INSERT INTO dt_lotti_co (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVETESTATALOTTO,CHIAVELOTTOGIACENZE,NUMEROCONTROLLO,DATACONTROLLO,DESCRIZIONE,"
            sSQL += "FASECONTROLLO,LIVELLOISPEZIONE,AQL,QUANTITALOTTO,QUANTITADACONTROLLARE,QUANTITACONTROLLATA,QUANTITADIFETTOSA,PERCDIFETTI,ESITO,OSSERVAZIONE,NOTAOSSERVAZIONE,AZIONE,"
            sSQL += "MAGAZZINODESTINAZIONE,RESPINTI,STATOCONTROLLO,DIPENDENTE,LABORATORIO,DATAESITO,TIPOCONTROLLO,PIANOISPEZIONE,NOTA)"
            ' INUSE is 0, and USERINUSE holds the session ID, which is used after the insert to
            ' read the new key back. PRGINUSE, PWPROGRAMMA and STATO are written empty.
            sSQL &= " VALUES(0,'" & Login.SessionID & "','','" & Me.Login.Utente & "','','" & Me.Login.Azienda & "','',"
            ' The key is computed inside the INSERT as the current maximum plus one, or 1 when the
            ' table is empty, because COALESCE replaces the NULL that MAX returns on no rows.
            sSQL &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_lotti_co AS NEWK),"
            sSQL &= ChiaveTestataLotto & ","
            sSQL &= ChiaveLottoGiacenze & ","
            sSQL &= "'" & Me.Utility.ValidateString(NumeroControllo, MatchType.Generico) & "',"
            sSQL &= DataControllo & ","
            sSQL &= "'" & Me.Utility.ValidateString(Descrizione, MatchType.Generico) & "',"
            sSQL &= "'" & Me.Utility.ValidateString(FaseControllo, MatchType.Generico) & "',"
            sSQL &= "'" & Me.Utility.ValidateString(LivelloIspezione, MatchType.Generico) & "',"
            ' Each decimal is rounded to 6 places and any comma is replaced with a dot. A culture
            ' that formats 1.5 as "1,5" would otherwise split the value into two SQL values and
            ' shift every column after it.
            sSQL &= Math.Round(AQL, 6).ToString.Replace(",", ".") & ","
            sSQL &= Math.Round(QuantitaLotto, 6).ToString.Replace(",", ".") & ","
            sSQL &= Math.Round(QuantitaDaControllare, 6).ToString.Replace(",", ".") & ","
            sSQL &= Math.Round(QuantitaControllata, 6).ToString.Replace(",", ".") & ","
            sSQL &= Math.Round(QuantitaDifettosa, 6).ToString.Replace(",", ".") & ","
            sSQL &= Math.Round(PercDifetti, 6).ToString.Replace(",", ".") & ","
            sSQL &= "'" & Me.Utility.ValidateString(objEsito.Codice & "", MatchType.Generico) & "',"
            sSQL &= "'" & Me.Utility.ValidateString(Osservazione, MatchType.Generico) & "',"
            sSQL &= "'" & Me.Utility.ValidateString(NotaOsservazione, MatchType.Generico) & "',"
            sSQL &= "'" & Me.Utility.ValidateString(Azione, MatchType.Generico) & "',"
            sSQL &= "'" & Utility.ValidateString(MagazzinoDestinazione, MatchType.Generico) & "',"
            ' Respinti is not rounded here, unlike the other quantities. Only its decimal
            ' separator is normalised.
            sSQL &= Respinti.ToString.Replace(",", ".") & ","
            ' Maps the state to its one-letter column code: Confermato 'C', BenestareAvvio 'A',
            ' Finito 'F', NonConfermato an empty string.
            Select Case StatoControllo
                Case StatoControlloQualitaLotti.Confermato
                    sSQL &= "'C',"
                Case StatoControlloQualitaLotti.BenestareAvvio
                    sSQL &= "'A',"
                Case StatoControlloQualitaLotti.Finito
                    sSQL &= "'F',"
                Case StatoControlloQualitaLotti.NonConfermato
                    sSQL &= "'',"
            End Select
            ' Writes DIPENDENTE, then an empty LABORATORIO.
            sSQL &= "'" & Me.Utility.ValidateString(Dipendente, MatchType.Generico) & "','',"
            sSQL &= "0,"  'Data Esito, non usata, recupero dal CQ conferma rapida
            sSQL &= TipoControllo & ","
            sSQL &= pianoIspezione & ","
            ' Nota is validated with MatchType.Note, while every other text field here uses
            ' MatchType.Generico.
            sSQL &= "'" & Me.Utility.ValidateString(Nota, MatchType.Note) & "')"
            Dim myCommand As New OdbcCommand(sSQL, DBdata, DBdataTran)

            ' Exactly one row must be inserted. Any other count aborts and returns -1.
            Dim Ris As Integer = myCommand.ExecuteNonQuery
            If Ris <> 1 Then
                Throw New Exception("er_InserisciControlloQualitaLotti")
            End If

            'Recupero la chiave
            Dim chiave As Integer = 1
            ' Reads back the highest CHIAVE tagged with this session's USERINUSE, inside the same
            ' transaction, so it sees the row just inserted. If the scalar is null the key stays
            ' at its default of 1.
            sSQL = "SELECT MAX(CHIAVE) FROM dt_lotti_co WHERE USERINUSE='" & Me.Login.SessionID & "'"
            myCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
            Dim TmpChiave As String = myCommand.ExecuteScalar & ""
            If TmpChiave <> "" Then chiave = Integer.Parse(TmpChiave)

            'SALVO CHIAVE
            Ris = Me.Utility.SetNextNumber(DBdata, DBdataTran, "NUMEROCONTROLLO", CLng(Numero), Login.Azienda, DataControllo.ToString.Substring(0, 4), "")
            ' SetNextNumber signals failure with 0.
            If Ris = 0 Then
                Throw New Exception("er_SetNextNumber")
            End If

            Return chiave
        Catch Err As Exception
            Utility.LogRecord(Err, Me.Login.Utente)
            ' -1 tells the idempotent overload to throw, which in turn makes the outer overload
            ' roll back.
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Modifica i dati dell'controllo qualità per il lotto
    ''' </summary>
    ''' <returns>Chiave inserita in caso di successo, -1 in caso di errore</returns>
    ''' <remarks></remarks>
    Public Function ModificaControlloQualitaLotti(ByVal Chiave As Integer, ByVal NumeroControllo As String, ByVal DataControllo As Integer, _
                                           ByVal Descrizione As String, ByVal FaseControllo As String, ByVal LivelloIspezione As String, ByVal AQL As Decimal,
                                           ByVal QuantitaLotto As Decimal, ByVal QuantitaDaControllare As Decimal, ByVal QuantitaControllata As Decimal,
                                           ByVal QuantitaDifettosa As Decimal, ByVal PercDifetti As Decimal, ByVal Respinti As Decimal, ByVal Esito As String, ByVal Osservazione As String, ByVal NotaOsservazione As String,
                                           ByVal AzioneControllo As String, ByVal MagazzinoDestinazione As String, ByVal StatoControllo As StatoControlloQualitaLotti, ByVal Dipendente As String,
                                           ByVal TipoControllo As TipoControllo, ByVal Nota As String) As Boolean
        ' Same connection and transaction pattern as the insert wrapper: open, call the inner
        ' overload, commit or roll back.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            'Apre tutte le connessioni
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            'INSERISCO
            Dim ris As Boolean = Me.ModificaControlloQualitaLotti(DBdata, DBdataTran, Chiave, NumeroControllo, DataControllo, Descrizione, FaseControllo,
                                                            LivelloIspezione, AQL, QuantitaLotto, QuantitaDaControllare, QuantitaControllata,
                                                            QuantitaDifettosa, PercDifetti, Respinti, Esito, Osservazione, NotaOsservazione, AzioneControllo, MagazzinoDestinazione, StatoControllo, Dipendente,
                                                            TipoControllo, Nota)

            ' The inner overload returns False on any failure. Throwing here routes to the
            ' rollback.
            If ris = False Then
                Throw New Exception("er_ModificaControlloQualitaLotti")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            ' True is returned only after the commit succeeds.
            Return True
        Catch Err As Exception
            ' Undoes the update whenever a transaction was started. An exception during Open
            ' reaches here with DBdataTran still Nothing.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(Err, Me.Login.Utente)
            Return False
        Finally
            ' Closes the connection on the error path, as in the insert wrapper.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Modifica i dati dell'controllo qualità per il lotto in via IDEMPOTENTE
    ''' </summary>
    ''' <returns>Chiave inserita in caso di successo, -1 in caso di errore</returns>
    ''' <remarks></remarks>
    Public Function ModificaControlloQualitaLotti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal NumeroControllo As String, ByVal DataControllo As Integer,
                                                  ByVal Descrizione As String, ByVal FaseControllo As String, ByVal LivelloIspezione As String, ByVal AQL As Decimal,
                                                  ByVal QuantitaLotto As Decimal, ByVal QuantitaDaControllare As Decimal, ByVal QuantitaControllata As Decimal,
                                                  ByVal QuantitaDifettosa As Decimal, ByVal PercDifetti As Decimal, ByVal Respinti As Decimal, ByVal CodiceEsito As String, ByVal Osservazione As String, ByVal NotaOsservazione As String,
                                                  ByVal AzioneControllo As String, ByVal MagazzinoDestinazione As String, ByVal StatoControllo As StatoControlloQualitaLotti, ByVal Dipendente As String,
                                                  ByVal TipoControllo As TipoControllo, ByVal Nota As String) As Boolean
        ' The record must already exist. RecuperaControlloQualitaLotti is expected to return an
        ' object whose Chiave is 0 or less when the key is not found.
        Try
            'CONTROLLI-------------------------------------------------------------------------------------
            Dim controlloOrigine As ControlloQualitaLotti = Me.RecuperaControlloQualitaLotti(DBdata, DBdataTran, Chiave)
            ' Stops before any SQL is built when the key does not match a stored control.
            If controlloOrigine.Chiave <= 0 Then
                Throw New Exception("er_ControlloOrigine")
            End If

            'Verifico l'esito
            Dim objEsito As New EsitoControlloQualita
            ' Same outcome rule as on insert: blank clears ESITO, and a non-blank code must
            ' resolve to an existing outcome.
            If (CodiceEsito & "").Trim <> "" Then
                objEsito = Me.RecuperaEsitoControlloQualita(DBdata, DBdataTran, CodiceEsito)
                If (objEsito.Codice & "").Trim = "" Then
                    Throw New Exception("er_RecuperaEsitoControlloQualita")
                End If
            End If
            Dim dataEsito As Integer = 0

            'MODIFICO
            Dim sSQL As String
            ' PWDATA takes the database server's timestamp. PWUTENTE and PWPROGRAMMA record the
            ' current user and tab application.
            sSQL = "UPDATE dt_lotti_co"
            sSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            sSQL &= " PWUTENTE='" & Me.Login.Utente & "',"
            sSQL &= " PWPROGRAMMA='" & Me.Login.ApplicazioneDelTab & "',"
            ' A blank NumeroControllo keeps the stored number, so callers can update the other
            ' fields without resupplying it.
            If (NumeroControllo & "").Trim <> "" Then
                sSQL &= " NUMEROCONTROLLO='" & Me.Utility.ValidateString(NumeroControllo, MatchType.Generico) & "',"
            End If
            sSQL &= " DATACONTROLLO=" & DataControllo & ","
            sSQL &= " DESCRIZIONE='" & Me.Utility.ValidateString(Descrizione, MatchType.Generico) & "',"
            sSQL &= " FASECONTROLLO='" & Me.Utility.ValidateString(FaseControllo, MatchType.Generico) & "',"
            sSQL &= " LIVELLOISPEZIONE='" & Me.Utility.ValidateString(LivelloIspezione, MatchType.Generico) & "',"
            ' AQL only has its separator normalised here, while the insert also rounds it to 6
            ' places.
            sSQL &= " AQL=" & AQL.ToString.Replace(",", ".") & ","
            sSQL &= " QUANTITALOTTO=" & Math.Round(QuantitaLotto, 6).ToString.Replace(",", ".") & ","
            sSQL &= " QUANTITADACONTROLLARE=" & Math.Round(QuantitaDaControllare, 6).ToString.Replace(",", ".") & ","
            sSQL &= " QUANTITACONTROLLATA=" & Math.Round(QuantitaControllata, 6).ToString.Replace(",", ".") & ","
            sSQL &= " QUANTITADIFETTOSA=" & Math.Round(QuantitaDifettosa, 6).ToString.Replace(",", ".") & ","
            sSQL &= " PERCDIFETTI=" & Math.Round(PercDifetti, 6).ToString.Replace(",", ".") & ","
            sSQL &= " RESPINTI=" & Math.Round(Respinti, 6).ToString.Replace(",", ".") & ","
            sSQL &= " ESITO='" & Me.Utility.ValidateString(objEsito.Codice & "", MatchType.Generico) & "',"
            sSQL &= " OSSERVAZIONE='" & Me.Utility.ValidateString(Osservazione, MatchType.Generico) & "',"
            sSQL &= " NOTAOSSERVAZIONE='" & Me.Utility.ValidateString(NotaOsservazione, MatchType.Generico) & "', "
            sSQL &= " AZIONE='" & Me.Utility.ValidateString(AzioneControllo, MatchType.Generico) & "', "
            sSQL &= " MAGAZZINODESTINAZIONE='" & Me.Utility.ValidateString(MagazzinoDestinazione, MatchType.Generico) & "', "

            ' Uses the same letter mapping as the insert, so a record written by one method reads
            ' consistently in the other.
            Select Case StatoControllo
                Case StatoControlloQualitaLotti.Confermato
                    sSQL &= " STATOCONTROLLO='C',"
                Case StatoControlloQualitaLotti.BenestareAvvio
                    sSQL &= " STATOCONTROLLO='A',"
                Case StatoControlloQualitaLotti.Finito
                    sSQL &= " STATOCONTROLLO='F',"
                Case StatoControlloQualitaLotti.NonConfermato
                    sSQL &= " STATOCONTROLLO='',"
            End Select

            sSQL &= " DIPENDENTE='" & Me.Utility.ValidateString(Dipendente, MatchType.Generico) & "',"
            ' Only TIPOCONTROLLO is rewritten. PIANOISPEZIONE, LABORATORIO and DATAESITO keep the
            ' values written at insert.
            sSQL &= " TIPOCONTROLLO=" & TipoControllo & ","
            sSQL &= " NOTA='" & Me.Utility.ValidateString(Nota, MatchType.Note) & "'"
            ' CHIAVE identifies a single row, so the affected-row check below requires exactly one
            ' match.
            sSQL &= " WHERE CHIAVE=" & Chiave
            Dim myCommand As New OdbcCommand(sSQL, DBdata, DBdataTran)

            Dim Ris As Integer = myCommand.ExecuteNonQuery
            ' A count other than 1 is treated as a failure, and the outer overload rolls back.
            If Ris <> 1 Then
                Throw New Exception("er_ModificaControlloQualitaLotti")
            End If

            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Conferma il controllo qualità per il lotto passato
    ''' </summary>
    ''' <returns>True in caso di successo, False in caso di errore</returns>
    ''' <remarks></remarks>
    Public Function ConfermaControlloQualitaLotti(ByVal Chiave As Integer, ByVal inserisciCampioni As Boolean) As Boolean
        ' Wraps confirmation in its own transaction, so the state change and any samples commit
        ' together.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            'Apre tutte le connessioni
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            'INSERISCO
            Dim ris As Boolean = Me.ConfermaControlloQualitaLotti(DBdata, DBdataTran, Chiave, inserisciCampioni)
            ' A failure anywhere in the confirmation chain, including a single sample insert,
            ' rolls back the whole operation.
            If ris = False Then
                Throw New Exception("er_ConfermaControlloQualitaLotti")
            End If

            ' Samples and the 'C' flag become visible only here, at commit.
            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch Err As Exception
            ' Rolls back the state change and any samples already inserted.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(Err, Me.Login.Utente)
            Return False
        Finally
            ' Closes the connection on the error path.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Conferma il controllo qualità per il lotto passato
    ''' </summary>
    ''' <returns>True in caso di successo, False in caso di errore</returns>
    ''' <remarks></remarks>
    Public Function ConfermaControlloQualitaLotti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As String, ByVal inserisciCampioni As Boolean) As Boolean
        ' Chiave is a String here, unlike the Integer in the outer overload, and is passed
        ' straight through to the lookup.
        Try
            Dim controlloOrigine As ControlloQualitaLotti = Me.RecuperaControlloQualitaLotti(DBdata, DBdataTran, Chiave)
            ' A missing record stops the confirmation before the state is touched.
            If controlloOrigine.Chiave <= 0 Then
                Throw New Exception("er_RecuperaControlloQualitaLotti")
            End If

            'Aggiorno
            If Not Me.ConfermaControlloQualitaLotti(DBdata, DBdataTran, controlloOrigine, inserisciCampioni) Then
                ' The key is added to the message so the log shows which control failed.
                Throw New Exception("er_ConfermaControlloQualitaLotti_" & Chiave)
            End If


            ' True only after the by-object overload has both set the flag and inserted any
            ' requested samples.
            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Conferma il controllo qualità per il lotto passato
    ''' </summary>
    ''' <returns>True in caso di successo, False in caso di errore</returns>
    ''' <remarks></remarks>
    Public Function ConfermaControlloQualitaLotti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal objControlloOri As ControlloQualitaLotti, ByVal inserisciCampioni As Boolean) As Boolean
        ' Works on an already loaded record, so a caller that holds the object can confirm it
        ' without a second lookup.
        Try
            'AGGIORNO LO STATO
            Dim colWhere As New Specialized.StringCollection
            ' The filter holds only the key, so SetFlag is expected to touch exactly one row.
            colWhere.Add("CHIAVE=" & objControlloOri.Chiave)
            ' Sets STATOCONTROLLO to 'C' for that row. The current state is not checked, so
            ' confirming again rewrites 'C' and can add samples again.
            Dim ris As Integer = Me.Utility.SetFlag(DBdata, DBdataTran, "dt_lotti_co", "C", "STATOCONTROLLO", colWhere)
            ' Any affected-row count other than 1 aborts the confirmation.
            If ris <> 1 Then
                Throw New Exception("er_ConfermaControlloQualitaLotti")
            End If

            'POSSIBILITA': va fatto con un lotto normale quando non si controllano i lotti accorpati
            'POSSIBILITA': va fatto con un lotto normale quando si controllano i lotti accorpati

            'E' prevista la creazione di una serie di campioni a partire dalla quantità da controllare
            'MA LE GESTIONI A VALLE (CONTROLLO PRODUZIONE, TIPO CONTROLLO RICERCA FRA CONTEGGIATURA) NON LO PERMETTONO
            If objControlloOri.QuantitaDaControllare > 0 Then
                ' Samples are created only when the caller asks for them and there is a positive
                ' quantity to check.
                If inserisciCampioni Then
                    ' Convert.ToInt32 rounds a decimal to the nearest integer, with halves going
                    ' to the even number. Example: 2.5 gives 2, 3.5 gives 4, and 0.4 gives 0,
                    ' which leaves the loop empty even though the outer test passed.
                    Dim ct As Integer = System.Convert.ToInt32(objControlloOri.QuantitaDaControllare)
                    For index As Integer = 1 To ct
                        ' One call per unit, all with identical fixed arguments. For a quantity of
                        ' 10, ten sample rows are inserted for this control key.
                        Dim inserisci As Boolean = Me.InserisciCampioneControlloQualitaLotti(DBdata, DBdataTran, objControlloOri.Chiave, "", Nothing, "", 1)
                        ' The first sample that fails aborts the loop, and the caller's
                        ' transaction discards the samples already added.
                        If inserisci = False Then
                            Throw New Exception("er_InserisciCampioneControlloQualitaLotti")
                        End If
                    Next
                End If
            End If

            ' True once the flag is set and every requested sample has been inserted.
            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Controlla se il controllo può essere eliminato
    ''' PWKERNEL-421 (Se il controllo ha generato carichi che sono stati utilizzati a valle allora il controllo non può essere cancellato.)
    ''' </summary>
    ''' <returns> True è eliminabile, false altrimenti</returns>
    ''' <remarks></remarks>
    Public Function ControllaEliminaControlloQualitaLotti(ByVal kControllo As Integer) As Boolean
        ' Read-only check, so a plain connection is opened with no transaction.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            ' The inner overload decides. This wrapper only manages the connection.
            Dim ris As Boolean = Me.ControllaEliminaControlloQualitaLotti(DBdata, kControllo)

            DBdata.Close()
            Return ris
        Catch Err As Exception
            Utility.LogRecord(Err, Me.Login.Utente)
            ' Errors also return False, so a caller cannot tell a failed check from a control that
            ' may not be deleted.
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Controlla se il controllo può essere eliminato
    ''' PWKERNEL-421 (Se il controllo ha generato carichi che sono stati utilizzati a valle allora il controllo non può essere cancellato.)
    ''' </summary>
    ''' <returns> True è eliminabile, false altrimenti</returns>
    ''' <remarks></remarks>
    Public Function ControllaEliminaControlloQualitaLotti(ByRef DBdata As OdbcConnection, ByVal kControllo As Integer) As Boolean
        ' Loads the control through the overload that takes no transaction, since nothing is
        ' written here.
        Try
            Dim controlloDaEliminare As ControlloQualitaLotti = Me.RecuperaControlloQualitaLotti(DBdata, kControllo)
            If controlloDaEliminare.Chiave <= 0 Then
                ' An unknown key is an error, logged with the key, and the result is False.
                Throw New Exception("er_ControlloOrigine_" & kControllo)
            End If
            ' A control with no destination warehouse generated no loads there, so it is always
            ' deletable.
            If (controlloDaEliminare.MagazzinoDestinazione Is Nothing) OrElse (controlloDaEliminare.MagazzinoDestinazione.Trim = "") Then
                Return True
            End If

            Dim gstMag As New FunzioniMagazzino(Login)
            ' The destination warehouse must exist. A blank Codice means it was not found.
            Dim objDestinazione As FunzioniMagazzino.Magazzino = gstMag.RecuperaInformazioniMazzino(DBdata, controlloDaEliminare.MagazzinoDestinazione)
            If (objDestinazione.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaInformazioniMazzino_" & controlloDaEliminare.MagazzinoDestinazione)
            End If

            'Recupero le giacenze di carico del lotto per chiave testata lotto e magazzino
            Dim objGiacenza As GiacenzaLotto = Me.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBdata, controlloDaEliminare.ChiaveTestataLotto, objDestinazione.Codice)
            ' The lot must have a stock record in the destination warehouse. Its available
            ' quantity is the limit compared against below.
            If objGiacenza.Chiave <= 0 Then
                Throw New Exception("er_RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino_" & controlloDaEliminare.ChiaveTestataLotto)
            End If
            Dim kMagCollaudo As String = ""
            ' The testing warehouse comes from the destination's own setting first, then from the
            ' company parameter MAGAZZINOCOLLAUDO. If neither is set, the check fails.
            If (objDestinazione.magazzinoCollaudo IsNot Nothing) AndAlso (objDestinazione.magazzinoCollaudo.Trim <> "") Then
                kMagCollaudo = objDestinazione.magazzinoCollaudo
            ElseIf Login.ParametriAziendali.ContainsKey("MAGAZZINOCOLLAUDO") AndAlso (Login.ParametriAziendali("MAGAZZINOCOLLAUDO") & "").trim() <> "" Then
                kMagCollaudo = Login.ParametriAziendali("MAGAZZINOCOLLAUDO")
            Else
                Throw New Exception("er_MAGAZZINOCOLLAUDO") 'E' valorizzato sul CQ
            End If

            ' Available quantity of the lot in the destination warehouse.
            Dim qtaDispoLotto As Decimal = objGiacenza.QuantitaDisponibile
            ' Running total of the quantities in movements that originate from this control's
            ' loads into the testing warehouse.
            Dim qtaDispoLottoDaCollaudo As Decimal = 0

            'NB) MOVIMENTI DI CARICO SUL LOTTO CHIAVELOTTOGIACENZE -> CERCO QUELLI CHE SONO STATI TRASFERITI DAL MAG DI CARICO DEL LOTTO AL MAG DI COLLAUDO
            'NB) QUANTITA' TRASFERITA (AGGREGATA PER TUTTI)

            Dim colMov As ArrayList = gstMag.RecuperaMovimentiMagazzinoDaChiaveControlloQ(DBdata, controlloDaEliminare.Chiave)
            ' Walks every movement linked to this control. Only loads ('+') into the testing
            ' warehouse count, and for each one the quantities of the movements that name it as
            ' their origin are added up.
            For Each movimento As FunzioniMagazzino.MovimentoMagazzino In colMov
                'Recupero solo quelli di carico coeff adeguati
                If (movimento.Segno = "+") AndAlso (movimento.Magazzino = kMagCollaudo) Then
                    Dim colMovimentoOrigine As ArrayList = gstMag.RecuperaMovimentiMagazzinoDaChiaveMovimentoOrigine(DBdata, movimento.Chiave)

                    ' A load with no derived movements adds nothing to the total.
                    If colMovimentoOrigine.Count > 0 Then
                        For Each movimentoOrigine As FunzioniMagazzino.MovimentoMagazzino In colMovimentoOrigine
                            qtaDispoLottoDaCollaudo += movimentoOrigine.Quantita
                        Next
                    End If
                End If
            Next

            'Effettuo controlli 
            If qtaDispoLottoDaCollaudo > qtaDispoLotto Then
                Return False
            End If

            ' No derived movement exceeds the available quantity, so the control may be deleted.
            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Me.Login.Utente)
            ' Any error counts as not deletable.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes a control inside its own transaction. The deletion itself is done by the overload
    ''' that takes the connection and transaction.
    ''' </summary>
    Public Function EliminaControlloQualitaLotti(ByVal ChiaveControllo As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            'Apro le connessioni
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            'POSSIBILITA': un controllo è presente su un LOTTO
            'UN CONTROLLO NON PUO' MAI ESSERE ELIMINATO CON LOTTI ACCORPATI, ANCHE SE HA CAUSATO DEI MOVIMENTI, PERCHE'
            'LA RATEIZZAZIONE COSA ACCADRA' PER TUTTE LE PARTITE DEL LOTTO (ELIMINATE ANCHE QUELLE CHE NON HANNO QTA STORBATA)

            'Eliminazione su lotto
            If Not Me.EliminaControlloQualitaLotti(DBdata, DBdataTran, ChiaveControllo) Then
                ' The inner overload reports failure with False, and throwing here sends control
                ' to the rollback.
                Throw New Exception("er_EliminaControlloQualitaLotti_" & ChiaveControllo)
            End If

            ' The deletion becomes permanent only here.
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch Err As Exception
            ' Undoes everything the inner deletion wrote before it failed.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(Err, Me.Login.Utente)
            Return False
        Finally
            ' Closes the connection on the error path.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

#End Region


End Class
