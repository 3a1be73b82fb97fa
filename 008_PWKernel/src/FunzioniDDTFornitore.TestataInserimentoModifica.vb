' Manages the header rows of supplier delivery notes (DDT) in table dt_ddtfor_head: choosing view
' or edit mode through record locks, inserting a new header and copying the supplier's notes onto
' it, updating header fields, and changing the comparison-report status. Every operation except
' the private insert comes as a pair of overloads. The outer overload opens its own connection
' from Login.DBAziendaString, begins a transaction and hands both to the inner overload. It
' commits on success and rolls back when an exception reaches it. The inner overload only works
' inside the caller's transaction and never commits. Errors are logged with Utility.LogRecord and
' turned into return values (Nothing, -1 or False), except in the inner ImpostaModalitaDDT, which
' rethrows.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan.Stampa
Imports TelnoVan.Costanti
Imports PWFileManager

Partial Public Class FunzioniDDTFornitore


#Region "Testata"

    ''' <summary>
    ''' Decides view or edit mode in a transaction of its own. The transaction is committed whatever
    ''' mode comes back, because the inner call may have set or released a lock. On any exception it
    ''' returns Nothing, so the caller gets the default value of ModalitaScheda rather than an
    ''' error.
    ''' </summary>
    Public Function ImpostaModalitaDDT(ByVal ChiaveDDT As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock,
                                       Optional ByVal ModalitaDaImpostare As String = "") As ModalitaScheda

        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            Dim Risultato As ModalitaScheda = ImpostaModalitaDDT(DBdata, DBdataTran, ChiaveDDT, RecordLock, ModalitaDaImpostare)
            DBdataTran.Commit()
            DBdata.Close()
            Return Risultato

        Catch ex As Exception

            ' DBdataTran is still Nothing when Open or BeginTransaction failed, so rollback is
            ' only attempted once a transaction exists.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally

            ' ConnectionState.Closed is 0, so State > 0 closes a connection that an exception left
            ' open; after the normal Close this is skipped.
            If DBdata.State > 0 Then DBdata.Close()

        End Try

    End Function

    ''' <summary>
    ''' Works inside the caller's transaction, and RecordLock is ByRef so the caller also receives
    ''' the lock details read here. Outcomes: locked by this session with "visualizza" tries to
    ''' unlock and gives view only if the unlock succeeds. Locked by this session otherwise gives
    ''' edit. Locked by another session gives view. Unlocked with "modifica" tries to lock and gives
    ''' edit only if that succeeds. Unlocked with any other value returns Risultato unchanged. The
    ''' mode text is compared case-insensitively.
    ''' </summary>
    Public Function ImpostaModalitaDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDT As Integer,
                                       ByRef RecordLock As TelnoVan.TelnoVan.RecordLock,
                                       Optional ByVal ModalitaDaImpostare As String = "") As ModalitaScheda

        Try

            Dim Risultato As New ModalitaScheda
            Dim campi As New System.Collections.Specialized.StringCollection

            ' The lock lookup filters on the header key, for example key 42 gives the condition
            ' "CHIAVE=42" against dt_ddtfor_head.
            campi.Add("CHIAVE=" & ChiaveDDT)
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, campi, "dt_ddtfor_head", True)

            If RecordLock.isLock Then
                ' A lock whose UserCode equals the current Login.SessionID belongs to this
                ' session, so it can be kept or released here.
                If RecordLock.UserCode = Login.SessionID Then
                    If ModalitaDaImpostare.ToLower = "visualizza" Then
                        ' If SbloccaRecordDDT reports failure, the lock stays in place and the
                        ' sheet keeps edit mode instead of dropping to view.
                        If SbloccaRecordDDT(DBdata, DBdataTran, False, "SessionID") Then Risultato = ModalitaScheda.Visualizzazione Else Risultato = ModalitaScheda.Modifica
                    Else
                        Risultato = ModalitaScheda.Modifica
                    End If
                    Return Risultato
                Else
                    ' A lock held by another session forces read-only mode and leaves that lock
                    ' untouched.
                    Risultato = ModalitaScheda.Visualizzazione
                    Return Risultato
                End If
            Else
                ' On this single line the Else belongs to the inner If. When the requested mode is
                ' not "modifica" (including the default empty string), neither assignment runs and
                ' the freshly created Risultato is returned.
                If ModalitaDaImpostare.ToLower = "modifica" Then If BloccaRecordDDT(DBdata, DBdataTran, ChiaveDDT) Then Risultato = ModalitaScheda.Modifica Else Risultato = ModalitaScheda.Visualizzazione
                Return Risultato
            End If

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' Rethrowing instead of returning a value lets the outer overload roll back any lock
            ' change made in this transaction.
            Throw

        End Try

    End Function

    ''' <summary>
    ''' Creates a header in its own transaction and returns the new CHIAVE, or -1 on any failure.
    ''' The inner overload reports failure as a value rather than an exception, so the &lt;= 0 check
    ''' below turns it into a throw. That throw makes the catch roll back work already done, such as
    ''' a header inserted before a note insert failed.
    ''' </summary>
    Public Function CreaTestataDDTFornitore(ByVal NumeroDDT As String,
                                            ByVal DataDDT As Integer,
                                            ByVal Fornitore As String,
                                            ByVal Causale As String,
                                            ByVal MagazzinoOrigine As String,
                                            ByVal MagazzinoDestinazione As String,
                                            ByVal Triangolazione As Triangolazione,
                                            ByVal CodiceFornitoreTriangolazione As String,
                                            ByVal DataMovimenti As Integer,
                                            ByVal ModalitaPagamento As String,
                                            ByVal Cig As String,
                                            ByVal Cup As String,
                                            ByVal DataArrivo As Integer,
                                            ByVal DataArrivoEffettiva As Integer,
                                            ByVal NotaSpedizione As String,
                                            ByVal MaterialeInEntrata As MaterialeInEntrata,
                                            ByVal modCons As String,
                                            ByVal modSped As String,
                                            ByVal magaArrivoMerce As String,
                                            ByVal ChiaveListaMagaOri As Integer,
                                            ByVal dataAccettazione As Integer,
                                            ByVal magaAccettazione As String,
                                            ByVal numSpedizione As String,
                                            ByVal idTrasporto As String,
                                            ByVal Colli As Decimal,
                                            ByVal Pallet As Decimal,
                                            ByVal ColliSfusi As Decimal) As Integer

        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            Dim retVal As Integer = CreaTestataDDTFornitore(DBdata, DBdataTran, NumeroDDT, DataDDT, Fornitore, Causale,
                                                            MagazzinoOrigine, MagazzinoDestinazione, Triangolazione, CodiceFornitoreTriangolazione,
                                                            DataMovimenti, ModalitaPagamento, Cig, Cup, DataArrivo, DataArrivoEffettiva,
                                                            NotaSpedizione, MaterialeInEntrata, modCons, modSped, magaArrivoMerce, ChiaveListaMagaOri,
                                                            dataAccettazione, magaAccettazione, numSpedizione, idTrasporto, Colli, Pallet, ColliSfusi)

            ' Without this throw, a -1 from the inner call would be committed together with
            ' whatever rows it had already written.
            If retVal <= 0 Then Throw New Exception("er_CreaTestataDDTFornitore")

            DBdataTran.Commit()
            DBdata.Close()

            Return retVal

        Catch ex As Exception

            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1

        Finally

            If DBdata.State > 0 Then DBdata.Close()

        End Try

    End Function

    ''' <summary>
    ''' Runs inside the caller's transaction. It reads the GestioneDDTFornitore parameters, inserts
    ''' the header with an initial comparison status, then copies qualifying notes of the supplier
    ''' element onto it. It returns the new key, or -1 after logging. It does not roll back, so a
    ''' caller that supplies its own transaction must check for a value &lt;= 0.
    ''' </summary>
    Public Function CreaTestataDDTFornitore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                            ByVal NumeroDDT As String,
                                            ByVal DataDDT As Integer,
                                            ByVal Fornitore As String,
                                            ByVal Causale As String,
                                            ByVal MagazzinoOrigine As String,
                                            ByVal MagazzinoDestinazione As String,
                                            ByVal Triangolazione As Triangolazione,
                                            ByVal CodiceFornitoreTriangolazione As String,
                                            ByVal DataMovimenti As Integer,
                                            ByVal ModalitaPagamento As String,
                                            ByVal Cig As String,
                                            ByVal Cup As String,
                                            ByVal DataArrivo As Integer,
                                            ByVal DataArrivoEffettiva As Integer,
                                            ByVal NotaSpedizione As String,
                                            ByVal MaterialeInEntrata As MaterialeInEntrata,
                                            ByVal modCons As String,
                                            ByVal modSped As String,
                                            ByVal magaArrivoMerce As String,
                                            ByVal ChiaveListaMagaOri As Integer,
                                            ByVal dataAccettazione As Integer,
                                            ByVal magaAccettazione As String,
                                            ByVal numSpedizione As String,
                                            ByVal idTrasporto As String,
                                            ByVal Colli As Decimal,
                                            ByVal Pallet As Decimal,
                                            ByVal ColliSfusi As Decimal) As Integer

        Try

            Dim tmp As Dictionary(Of String, String) = Utility.GetParameters("GestioneDDTFornitore", "", True)
            Dim StatoSegnalazioneConfronto As StatoSegnalazioneConfronto = StatoSegnalazioneConfronto.NonImpostato
            ' The status becomes Nessuno only when UTILIZZACONTROLLO exists, is non-blank and
            ' parses as True; otherwise it stays NonImpostato. Boolean.Parse accepts only
            ' true/false text (any case, surrounding spaces allowed), so a value such as "1"
            ' throws and the whole creation returns -1.
            If tmp.ContainsKey("UTILIZZACONTROLLO") AndAlso If(tmp("UTILIZZACONTROLLO"), "").Trim() <> "" AndAlso Boolean.Parse(tmp("UTILIZZACONTROLLO")) = True Then
                StatoSegnalazioneConfronto = StatoSegnalazioneConfronto.Nessuno
            End If

            'Recupando inserimento head
            Dim chk As Integer = InserisciTestataDDTFornitore(DBdata, DBdataTran, NumeroDDT, DataDDT, Fornitore, Causale,
                                                              MagazzinoOrigine, MagazzinoDestinazione, Triangolazione, CodiceFornitoreTriangolazione,
                                                              DataMovimenti, ModalitaPagamento, Cig, Cup, DataArrivo, DataArrivoEffettiva,
                                                              NotaSpedizione, MaterialeInEntrata, modCons, modSped, magaArrivoMerce, ChiaveListaMagaOri,
                                                              dataAccettazione, magaAccettazione, numSpedizione, idTrasporto, Colli, Pallet, ColliSfusi,
                                                              StatoSegnalazioneConfronto)
            ' Stopping here skips the note copy when the header could not be inserted, since notes
            ' need the header key chk.
            If chk <= 0 Then Throw New Exception("er_InserisciTestataDDTFornitore")

            '******RIPORTO NOTE SULLA TESTATA DDT DAI MODELLI AZIENDALI******
            'aggiungo il tipo nota di tipo stringa
            Dim TipoNota_FOR As String = "DDTFORNITORE"

            'Dichiaro e istanzio un oggetto elemento
            Dim FE As New FunzioniElementi(Login)

            ' Restricts the notes fetched from the supplier element to those whose ARGOMENTONOTA
            ' is empty or 'PO'.
            Dim param As New System.Collections.Specialized.StringCollection
            param.Add("ARGOMENTONOTA IN ('','PO')")
            'recupero note dall'elemento fornitore
            Dim NoteTestata As ArrayList = FE.RecuperaNote(Fornitore, FunzioniCommenti.NoteDaRecuperare.Tutte, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, param)

            'Scorro lunghezza note estratte dall'elemento e inserisco
            If NoteTestata.Count > 0 Then
                ' Each note fetched from the supplier is tested on its own, and only the
                ' qualifying ones are written to the new header.
                For Each noteEl As FunzioniCommenti.Nota In NoteTestata
                    'ricavo tipo nota
                    Dim TipoNotaRientro As FunzioniCommenti.TipoNota = FunzioniCommenti.TipoNota.RiportataDaElemento
                    ' A note is stored as RiportataDaElemento unless its TIPONOTA equals
                    ' Commerciale, in which case it keeps the commercial type.
                    If noteEl.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Commerciale Then TipoNotaRientro = FunzioniCommenti.TipoNota.Commerciale
                    ' A note is copied if either of two conditions holds. The first is that it is
                    ' commercial and RIPORTONOTECOMMERCIALI parses as True. The second is that its
                    ' TIPIDOCUMENTO is non-blank and contains "DDTFORNITORE" as a case-sensitive
                    ' substring. For example, TIPIDOCUMENTO "DDTCLIENTE;DDTFORNITORE" qualifies
                    ' even when commercial copying is off.
                    With noteEl
                        'RIPORTA NOTA SOLO SE ?
                        If (TipoNotaRientro = FunzioniCommenti.TipoNota.Commerciale AndAlso tmp.ContainsKey("RIPORTONOTECOMMERCIALI") AndAlso If(tmp("RIPORTONOTECOMMERCIALI"), "").Trim() <> "" AndAlso Boolean.Parse(tmp("RIPORTONOTECOMMERCIALI"))) OrElse (((.CampiCodice("TIPIDOCUMENTO") & "").trim <> "") AndAlso (.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf(TipoNota_FOR) <> -1)) Then
                            ' Each copied note is attached to header chk in position "FONDO" with
                            ' its argument, expiry date and resolved type. A single failed insert
                            ' throws, so creation returns -1 and the caller rolls back the header
                            ' too.
                            If InserisciNotaTestataDDTFornitore(DBdata, DBdataTran, chk, .pa, "FONDO", CStr(.CampiCodice("ARGOMENTONOTA")), .CampiCodice("DATASCADENZA"), TipoNotaRientro) = False Then
                                Throw New Exception("er_InserisciNotaTestataDDTFornitore")
                            End If
                        End If
                    End With
                Next
            End If

            ' chk is the key read back after the insert, which becomes the outer overload's return
            ' value.
            Return chk
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Builds one INSERT with inline literals for all header columns except MODALITAPAGAMENTO,
    ''' which goes through an ODBC parameter. It then reads back the new key. It returns that key,
    ''' or -1 after logging when the insert does not affect exactly one row or anything throws.
    ''' </summary>
    Private Function InserisciTestataDDTFornitore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                  ByVal NumeroDDT As String,
                                                  ByVal DataDDT As Integer,
                                                  ByVal Fornitore As String,
                                                  ByVal Causale As String,
                                                  ByVal MagazzinoOrigine As String,
                                                  ByVal MagazzinoDestinazione As String,
                                                  ByVal Triangolazione As Triangolazione,
                                                  ByVal CodiceFornitoreTriangolazione As String,
                                                  ByVal DataMovimenti As Integer,
                                                  ByVal ModalitaPagamento As String,
                                                  ByVal Cig As String,
                                                  ByVal Cup As String,
                                                  ByVal DataArrivo As Integer,
                                                  ByVal DataArrivoEffettiva As Integer,
                                                  ByVal NotaSpedizione As String,
                                                  ByVal MaterialeInEntrata As MaterialeInEntrata,
                                                  ByVal modCons As String,
                                                  ByVal modSped As String,
                                                  ByVal magaArrivoMerce As String,
                                                  ByVal ChiaveListaMagaOri As Integer,
                                                  ByVal dataAccettazione As Integer,
                                                  ByVal magaAccettazione As String,
                                                  ByVal numSpedizione As String,
                                                  ByVal idTrasporto As String,
                                                  ByVal Colli As Decimal,
                                                  ByVal Pallet As Decimal,
                                                  ByVal ColliSfusi As Decimal,
                                                  ByVal StatoSegnalazioneConfronto As StatoSegnalazioneConfronto) As Integer

        Try

            'QUERY Insert Testata
            Dim Sql As String = "INSERT INTO dt_ddtfor_head (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,"
            ' The column list and the VALUES list that follows are matched purely by position, so
            ' a column added or moved here needs the same change in the values.
            Sql = Sql & "DITTA,STATO,CHIAVE,NUMERODDT,DATADDT,CODICEFORNITORE,CAUSALE,MAGAZZINOORIGINE,"
            Sql = Sql & "MAGAZZINODESTINAZIONE,DATACREAZIONE,TOTALE,RIFERIMENTI,STAMPATO,"
            Sql = Sql & "AVANZAMENTOFATTURAZIONE,TOTALEFATTURATO,RIFERIMENTICOMMESSE,TRIANGOLAZIONE,CHIAVEORDINETRIANGOLAZIONE,"
            Sql = Sql & "AVANZAMENTOORDINETRIANGOLAZIONE,CODICEFORNITORETRIANGOLAZIONE,DATAMOVIMENTI,"
            Sql = Sql & "RIFERIMENTINUMEROORDINICONTOLAVORO,RIFERIMENTINUMEROORDINIACQUISTO,TOTALEAMAGAZZINO,"
            Sql = Sql & "MODALITAPAGAMENTO,UTENTECREAZIONE,CIG,CUP,DATAARRIVO,DATAARRIVOEFFETTIVO,NOTASPEDIZIONE,"
            Sql = Sql & "MATERIALEINENTRATA,MODCONS,MODSPED,MAGAARRIVOMERCE,INVIATO,CHIAVELISTAMAGAORI,NONFATTFORZATO,"
            Sql = Sql & "DATAACCETTAZIONE,MAGAACCETTAZIONE,AVANZPRELIEVO,NUMEROSPEDIZIONE,IDTRASPORTO,COLLI,PALLET,COLLISFUSI,"
            Sql = Sql & "STATOSEGNCONFR)"

            ' INUSE 0, USERINUSE set to the session ID and empty PRGINUSE. The session ID stored
            ' here is what the key lookup after the insert searches for.
            Sql = Sql & " VALUES(0,'" & Login.SessionID & "','',"
            Sql = Sql & "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            Sql = Sql & "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.SoloCaratteriAlfanumericiConSegni) & "','',"
            ' The key is computed inside the statement as the current maximum plus one. On an
            ' empty table MAX is NULL and COALESCE gives 1; with a maximum of 57 the new row gets
            ' 58.
            Sql = Sql & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ddtfor_head AS NEWK ),"
            Sql = Sql & "'" & Utility.ValidateString(NumeroDDT, TelnoVan.TelnoVan.MatchType.SoloCaratteriAlfanumericiConSegni) & "',"
            Sql = Sql & DataDDT & ","
            Sql = Sql & "'" & Utility.ValidateString(Fornitore, TelnoVan.TelnoVan.MatchType.SoloCaratteriAlfanumericiConSegni) & "',"
            Sql = Sql & "'" & Utility.ValidateString(Causale, TelnoVan.TelnoVan.MatchType.SoloCaratteriAlfanumericiConSegni) & "',"
            Sql = Sql & "'" & Utility.ValidateString(MagazzinoOrigine, TelnoVan.TelnoVan.MatchType.SoloCaratteriAlfanumericiConSegni) & "',"
            Sql = Sql & "'" & Utility.ValidateString(MagazzinoDestinazione, TelnoVan.TelnoVan.MatchType.SoloCaratteriAlfanumericiConSegni) & "',"
            ' Invariant culture keeps the date and time separators fixed regardless of the
            ' server's regional settings.
            Sql = Sql & "'" & Date.Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            ' Starting values for totals, references, printed flag and invoicing progress: TOTALE
            ' 0, RIFERIMENTI empty, STAMPATO 'false', AVANZAMENTOFATTURAZIONE 'N', TOTALEFATTURATO
            ' 0, RIFERIMENTICOMMESSE empty.
            Sql = Sql & "0,"
            Sql = Sql & "'',"
            Sql = Sql & "'false',"
            Sql = Sql & "'N',"
            Sql = Sql & "0,"
            Sql = Sql & "'',"
            ' The enum is written as its integer value, as are MaterialeInEntrata and the
            ' comparison status further down.
            Sql = Sql & CInt(Triangolazione).ToString & ","
            ' CHIAVEORDINETRIANGOLAZIONE starts at 0 and AVANZAMENTOORDINETRIANGOLAZIONE at 'N'.
            Sql = Sql & "0,"
            Sql = Sql & "'N',"
            ' Appending "" turns a Nothing string into an empty string before validation, so a
            ' missing code is stored as ''.
            Sql = Sql & "'" & Utility.ValidateString(CodiceFornitoreTriangolazione & "", TelnoVan.TelnoVan.MatchType.SoloCaratteriAlfanumericiConSegni) & "',"
            Sql = Sql & DataMovimenti & ","
            Sql = Sql & "'',"
            Sql = Sql & "'',"
            Sql = Sql & "0,"
            ' The only placeholder in the statement, bound to MODALITAPAGAMENTO. ODBC matches ?
            ' placeholders by position, so the parameter name used when binding has no effect.
            Sql = Sql & "?,"
            ' UTENTECREAZIONE records the logged-in user who created the header.
            Sql = Sql & "'" & Login.Utente & "',"
            Sql = Sql & "'" & Utility.ValidateString(Cig & "", TelnoVan.TelnoVan.MatchType.SoloCaratteriAlfanumericiConSegni) & "',"
            Sql = Sql & "'" & Utility.ValidateString(Cup & "", TelnoVan.TelnoVan.MatchType.SoloCaratteriAlfanumericiConSegni) & "',"
            Sql = Sql & DataArrivo & ","
            Sql = Sql & DataArrivoEffettiva & ","
            Sql = Sql & "'" & Utility.ValidateString(NotaSpedizione, TelnoVan.TelnoVan.MatchType.SoloCaratteriAlfanumericiConSegni) & "',"
            Sql = Sql & CInt(MaterialeInEntrata).ToString & ","
            Sql = Sql & "'" & Utility.ValidateString(modCons & "", TelnoVan.TelnoVan.MatchType.SoloCaratteriAlfanumericiConSegni) & "',"
            Sql = Sql & "'" & Utility.ValidateString(modSped & "", TelnoVan.TelnoVan.MatchType.SoloCaratteriAlfanumericiConSegni) & "',"
            Sql = Sql & "'" & Utility.ValidateString(magaArrivoMerce & "", TelnoVan.TelnoVan.MatchType.SoloCaratteriAlfanumericiConSegni) & "', "
            ' INVIATO starts at 0.
            Sql = Sql & "0,"
            Sql = Sql & ChiaveListaMagaOri & ","
            ' NONFATTFORZATO starts at 0; the 0 on AVANZPRELIEVO below works the same way.
            Sql = Sql & 0 & ","
            Sql = Sql & dataAccettazione & ","
            Sql = Sql & "'" & Utility.ValidateString(magaAccettazione & "", TelnoVan.TelnoVan.MatchType.SoloCaratteriAlfanumericiConSegni) & "',"
            Sql = Sql & 0 & ","
            Sql = Sql & "'" & Utility.ValidateString(numSpedizione & "", TelnoVan.TelnoVan.MatchType.SoloCaratteriAlfanumericiConSegni) & "',"
            Sql = Sql & "'" & Utility.ValidateString(idTrasporto & "", TelnoVan.TelnoVan.MatchType.SoloCaratteriAlfanumericiConSegni) & "',"
            ' Decimal.ToString follows the current culture, so the comma is swapped for a dot to
            ' form a valid SQL number. With a comma culture, 12.5 prints as "12,5" and is sent as
            ' 12.5, after rounding to 6 decimals.
            Sql = Sql & Math.Round(Colli, 6).ToString.Replace(",", ".") & ","
            Sql = Sql & Math.Round(Pallet, 6).ToString.Replace(",", ".") & ","
            Sql = Sql & Math.Round(ColliSfusi, 6).ToString.Replace(",", ".") & ","
            ' The comparison status chosen by the caller closes the VALUES list and the statement.
            Sql = Sql & CInt(StatoSegnalazioneConfronto).ToString & ")"

            'Inserimento della testata
            Dim Head_InsertCommand As New OdbcCommand(Sql, DBdata, DBdataTran)
            ' A Nothing payment method is sent as an empty string, since the value is bound as a
            ' parameter rather than concatenated.
            Head_InsertCommand.Parameters.AddWithValue("@MODALITAPAGAMENTO", If(ModalitaPagamento, ""))

            'Testata inserita, recupero la chiave
            If Head_InsertCommand.ExecuteNonQuery = 1 Then
                ' Starts at 1, so if the read-back returns NULL (turned into "" by & "") the
                ' function reports key 1.
                Dim DDTFornitoreCreato As Integer = 1
                ' The new row carries this session's ID in USERINUSE and received the highest key
                ' at insert time, so the maximum CHIAVE among this session's rows is the row just
                ' inserted.
                Sql = "SELECT MAX(CHIAVE) FROM dt_ddtfor_head WHERE USERINUSE = '" & Login.SessionID & "'"
                Head_InsertCommand = New OdbcCommand(Sql, DBdata, DBdataTran)
                Dim stringa As String = Head_InsertCommand.ExecuteScalar & ""
                If stringa <> "" Then DDTFornitoreCreato = Integer.Parse(stringa)
                Return DDTFornitoreCreato
            Else
                ' Any row count other than 1 is raised as an exception so the catch below logs it
                ' and returns -1.
                Throw New Exception("er_InserisciTestataDDTFornitore")
            End If

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return -1

        End Try

    End Function


    ''' <summary>
    ''' Updates a header in its own transaction and returns True only if the inner update and the
    ''' propagation both succeeded. Otherwise everything is rolled back and False is returned.
    ''' </summary>
    Public Function ModificaTestataDDTFornitore(ByVal ChiaveDDT As Integer,
                                                ByVal NumeroDDT As String,
                                                ByVal DataDDT As Integer,
                                                ByVal DataMovimenti As Integer,
                                                ByVal ModalitaPagamento As String,
                                                ByVal Cig As String,
                                                ByVal Cup As String,
                                                ByVal DataArrivo As Integer,
                                                ByVal DataArrivoEff As Integer,
                                                ByVal NotaSpedizione As String,
                                                ByVal MaterialeInEntrata As MaterialeInEntrata,
                                                ByVal modCons As String,
                                                ByVal modSped As String,
                                                ByVal dataAcc As Integer,
                                                ByVal numSpedizione As String,
                                                ByVal idTrasporto As String,
                                                ByVal Colli As Decimal,
                                                ByVal Pallet As Decimal,
                                                ByVal ColliSfusi As Decimal,
                                                Optional ByVal AggiornaDataMovimenti As Boolean = True) As Boolean

        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If ModificaTestataDDTFornitore(DBdata, DBdataTran, ChiaveDDT, NumeroDDT, DataDDT, DataMovimenti, ModalitaPagamento,
                                           Cig, Cup, DataArrivo, DataArrivoEff, NotaSpedizione, MaterialeInEntrata, modCons, modSped,
                                           dataAcc, numSpedizione, idTrasporto, Colli, Pallet, ColliSfusi, AggiornaDataMovimenti) = False Then
                Throw New Exception("er_ModificaTestataDDTFornitore")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception

            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally

            If DBdata.State > 0 Then DBdata.Close()

        End Try

    End Function

    ''' <summary>
    ''' Runs inside the caller's transaction. It loads the existing header, overwrites the editable
    ''' fields, resets the printed flag, and then propagates number, date and movement date to the
    ''' DDT rows and stock movements. It returns False after logging on any failure and leaves
    ''' rollback to the caller.
    ''' </summary>
    Public Function ModificaTestataDDTFornitore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                                ByVal ChiaveDDT As Integer,
                                                ByVal NumeroDDT As String,
                                                ByVal DataDDT As Integer,
                                                ByVal DataMovimenti As Integer,
                                                ByVal ModalitaPagamento As String,
                                                ByVal Cig As String,
                                                ByVal Cup As String,
                                                ByVal DataArrivo As Integer,
                                                ByVal DataArrivoEff As Integer,
                                                ByVal NotaSpedizione As String,
                                                ByVal MaterialeInEntrata As MaterialeInEntrata,
                                                ByVal modCons As String,
                                                ByVal modSped As String,
                                                ByVal dataAcc As Integer,
                                                ByVal numSpedizione As String,
                                                ByVal idTrasporto As String,
                                                ByVal Colli As Decimal,
                                                ByVal Pallet As Decimal,
                                                ByVal ColliSfusi As Decimal,
                                                Optional ByVal AggiornaDataMovimenti As Boolean = True) As Boolean

        Try

            Dim testata As TestataDDTFornitore = RecuperaTestataDDTFornitore(DBdata, DBdataTran, ChiaveDDT)
            ' A key <= 0 on the loaded header means the DDT was not found, and the update is
            ' refused before any row is written.
            If testata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTFornitore_" & ChiaveDDT)

            ' The movement-date propagation is requested only when it was asked for and the date
            ' actually changes. If DataMovimenti equals the stored value, the flag becomes False
            ' even when the caller passed True.
            AggiornaDataMovimenti = AggiornaDataMovimenti AndAlso DataMovimenti <> testata.DataMovimenti

            'UPDATE Testata
            Dim Sql As String = "UPDATE dt_ddtfor_head"
            Sql = Sql & " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql = Sql & " PWUTENTE='" & Login.Utente & "',"
            Sql = Sql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' NUMERODDT and MODALITAPAGAMENTO are ? placeholders. Because ODBC binds by position,
            ' the parameters below must be added in this same order.
            Sql = Sql & " NUMERODDT=?,"
            Sql = Sql & " DATADDT=" & DataDDT & ","
            Sql = Sql & " MODALITAPAGAMENTO=?,"
            Sql = Sql & " DATAMOVIMENTI=" & DataMovimenti & ","
            Sql = Sql & " CIG='" & Utility.ValidateString(Cig, MatchType.SoloCaratteriAlfanumericiConSegni) & "',"
            Sql = Sql & " CUP='" & Utility.ValidateString(Cup, MatchType.SoloCaratteriAlfanumericiConSegni) & "',"
            Sql = Sql & " DATAARRIVO=" & DataArrivo & ","
            Sql = Sql & " DATAARRIVOEFFETTIVO=" & DataArrivoEff & ","
            Sql = Sql & " NOTASPEDIZIONE='" & Utility.ValidateString(NotaSpedizione, MatchType.SoloCaratteriAlfanumericiConSegni) & "',"
            Sql = Sql & " MATERIALEINENTRATA=" & CInt(MaterialeInEntrata).ToString & ","
            Sql = Sql & " MODCONS='" & Utility.ValidateString(modCons, MatchType.SoloCaratteriAlfanumericiConSegni) & "',"
            Sql = Sql & " MODSPED='" & Utility.ValidateString(modSped, MatchType.SoloCaratteriAlfanumericiConSegni) & "',"
            ' Each modification marks the header as not printed.
            Sql = Sql & " STAMPATO='false',"
            Sql = Sql & " DATAACCETTAZIONE=" & dataAcc & ","
            ' Shipment number and transport ID are trimmed here, and Nothing becomes an empty
            ' string before validation.
            Sql = Sql & " NUMEROSPEDIZIONE='" & Utility.ValidateString((numSpedizione & "").Trim, MatchType.SoloCaratteriAlfanumericiConSegni) & "',"
            Sql = Sql & " IDTRASPORTO='" & Utility.ValidateString((idTrasporto & "").Trim, MatchType.SoloCaratteriAlfanumericiConSegni) & "',"
            ' Same rounding to 6 decimals and comma-to-dot conversion as the insert, so the
            ' literal does not depend on the culture.
            Sql = Sql & " COLLI=" & Math.Round(Colli, 6).ToString.Replace(",", ".") & ","
            Sql = Sql & " PALLET=" & Math.Round(Pallet, 6).ToString.Replace(",", ".") & ","
            Sql = Sql & " COLLISFUSI=" & Math.Round(ColliSfusi, 6).ToString.Replace(",", ".")
            ' The update targets exactly one header; the row-count check below rejects an update
            ' that matched 0 rows.
            Sql = Sql & " WHERE CHIAVE=" & ChiaveDDT

            'UDPATE dell'head
            Dim Head_UpdateCommand As New OdbcCommand(Sql, DBdata, DBdataTran)
            ' Added before MODALITAPAGAMENTO because NUMERODDT's placeholder comes first in the
            ' SET list.
            Head_UpdateCommand.Parameters.AddWithValue("@NUMERODDT", If(NumeroDDT, ""))
            Head_UpdateCommand.Parameters.AddWithValue("@MODALITAPAGAMENTO", If(ModalitaPagamento, ""))

            'Testata aggiornata
            If Head_UpdateCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaTestataDDTFornitore")

            ' The new number, date and movement date are passed to the rows and movements, along
            ' with the recomputed flag. A False result is raised so the catch returns False and
            ' the caller's rollback also undoes the header update.
            If AggiornaRiferimentiTestataDDTFornitoreSuRigheDDTeMovimentiMagazzino(DBdata, DBdataTran, ChiaveDDT, NumeroDDT, DataDDT, DataMovimenti, Nothing, AggiornaDataMovimenti) = False Then
                Throw New Exception("er_AggiornaRiferimentiTestataDDTFornitoreSuRigheDDTeMovimentiMagazzino")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Changes the comparison-report status in its own transaction. A False from the inner call is
    ''' turned into an exception, so the catch rolls back and returns False.
    ''' </summary>
    Public Function ModificaStatoSegnalazioneConfronto(ByVal ChiaveDDT As Integer, ByVal NewStato As FunzioniDDTFornitore.StatoSegnalazioneConfronto) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction
            If ModificaStatoSegnalazioneConfronto(DBdata, DBdataTran, ChiaveDDT, NewStato) = False Then Throw New Exception("er_ModificaStatoSegnalazioneConfronto")

            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False

        Finally

            If DBdata.State <> System.Data.ConnectionState.Closed Then DBdata.Close()

        End Try

    End Function

    ''' <summary>
    ''' Writes the new status and the audit fields (PWDATA, PWUTENTE, PWPROGRAMMA) for one header.
    ''' Any row count other than 1, for example an unknown key, makes it log and return False.
    ''' </summary>
    Public Function ModificaStatoSegnalazioneConfronto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDT As Integer, ByVal NewStato As FunzioniDDTFornitore.StatoSegnalazioneConfronto) As Boolean

        Try

            'UPDATE Testata
            Dim Sql As String = "UPDATE dt_ddtfor_head"
            Sql = Sql & " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql = Sql & " PWUTENTE='" & Login.Utente & "',"
            Sql = Sql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' The status enum is stored as its integer value, matching how the insert writes
            ' STATOSEGNCONFR.
            Sql = Sql & " STATOSEGNCONFR=" & CInt(NewStato)
            Sql = Sql & " WHERE CHIAVE=" & ChiaveDDT

            'UDPATE dell'head
            Dim QueryCommand As New OdbcCommand(Sql, DBdata, DBdataTran)

            'Testata aggiornata
            If Not QueryCommand.ExecuteNonQuery = 1 Then
                Throw New Exception("er_ModificaStatoSegnalazioneConfronto")
            End If

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

#End Region


End Class
