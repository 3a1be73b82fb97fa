' Manages offer-of-sale rows and the notes attached to rows in transit, all stored through ODBC.
' ModificaRigaOffertaVendita_Dati rewrites every editable column of one dt_offven_rows record in a
' single UPDATE. EliminaRigheOffertaDaPromozione deletes the rows tied to a promotion detail and
' can then refresh the offer header. The note methods read, insert, edit and delete records of
' dt_offven_tran_note by handing table name, filters and column values to FunzioniCommenti. Most
' operations come as overload pairs: the one without a connection opens its own from
' Login.DBAziendaString, starts a transaction for writes, calls the overload that takes DBdata and
' DBdataTran, then commits or rolls back and closes. Failures are never rethrown to the caller;
' they are logged with Utility.LogRecord and turned into False or Nothing, so every caller must
' check the return value.
Imports System.Web
Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports System.Data.SqlClient

Partial Public Class FunzioniOfferteVendita


    ''' <summary>
    ''' Updates one row in dt_offven_rows, chosen by ChiaveRiga, inside the connection and
    ''' transaction the caller supplies. It returns True only when exactly one record changed. On
    ''' any failure it logs the error and returns False without rolling back, so committing or
    ''' rolling back is left to the caller. Six values travel as ODBC parameters; all other values
    ''' are written into the SQL text itself.
    ''' </summary>
    Private Function ModificaRigaOffertaVendita_Dati(ByRef DBdata As Data.Odbc.OdbcConnection, ByRef DBdataTran As Data.Odbc.OdbcTransaction, _
                                                     ByVal ChiaveRiga As Integer, ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, ByVal Intestatario As String, ByVal ClienteFatturazione As String, _
                                                     ByVal CodiceProdotto As String, ByVal DataConsegnaRichiesta As Integer, ByVal Um As String, ByVal Quantita As Decimal, _
                                                     ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, _
                                                     ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal, _
                                                     ByVal CodiceIva As String, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, ByVal Capozona As String, ByVal ProvvigioneCapozona As Decimal, ByVal Agente As String, _
                                                     ByVal ProvvigioneAgente As Decimal, ByVal Negozio As String, ByVal ProvvigioneNegozio As Decimal, ByVal Magazzino As String, ByVal Omaggio As Boolean, ByVal DescrizioneProdotto As String, _
                                                     ByVal RicalcoloPrzNetto As Boolean, ByVal VaTot As Decimal, ByVal Cambio As Decimal, ByVal VaTotVA As Decimal, ByVal Promozione As Integer, ByVal KKit As Integer, _
                                                     ByVal dimensLun As Decimal, ByVal dimensLar As Decimal, ByVal dimensAlt As Decimal, _
                                                     ByVal dimensioni As String, ByVal volume As Decimal, _
                                                     ByVal Valuta As String, ByVal UMVendita As String, ByVal QuantitaVendita As Decimal, ByVal PrezzoVendita As Decimal, ByVal DataConsegnaPrevista As Integer, ByVal Commessa As String, ByVal PrezzoNettoListino As Decimal) As Boolean

        Dim strSQL As String
        Dim oRecord As OdbcCommand

        Try
            'Se non è riga di tipo commento o descrittivo modifico normalmente, altrimenti forzo la quantità ad 1 
            If TipoRiga = TipoRigaCicloAttivo.TipoRigaCommento OrElse TipoRiga = TipoRigaCicloAttivo.TipoRigaDescrittivo Then
                ' Quantita is passed ByVal, so forcing it to 1 changes only the value written
                ' here, not the caller's variable. QuantitaVendita is not forced and is written as
                ' passed.
                Quantita = 1
            End If

            'Aggiorno i dati della riga
            strSQL = "UPDATE dt_offven_rows"
            ' PWDATA takes the database server's clock through CURRENT_TIMESTAMP, not the
            ' application's clock.
            strSQL = strSQL & " SET PWDATA=CURRENT_TIMESTAMP,"
            ' ODBC parameters are positional: the names given to AddWithValue below are ignored,
            ' and values bind to the ? markers in text order. That order is PWUTENTE, PWPROGRAMMA,
            ' ELEMENTO, VALUTA, CLIENTEFATTURAZIONE, CODICEIVA. Adding a new ? here needs a
            ' matching AddWithValue at the same position.
            strSQL = strSQL & " PWUTENTE=?,"
            strSQL = strSQL & " PWPROGRAMMA=?,"
            ' The integer dates (DATACONSEGNARICHIESTA, DATARIFERIMENTICLIENTE, DATACONSPREVISTA)
            ' are concatenated as bare numeric literals, in whatever integer form the caller
            ' supplies.
            strSQL = strSQL & " DATACONSEGNARICHIESTA=" & DataConsegnaRichiesta & ","
            strSQL = strSQL & " ELEMENTO=?,"
            strSQL = strSQL & " VALUTA=?,"
            strSQL = strSQL & " CLIENTEFATTURAZIONE=?,"
            ' Each text column follows the same pattern. If(x, "") turns Nothing into an empty
            ' string, the value goes through Utility.ValidateString with MatchType.TipoStringaSQL,
            ' and the result is enclosed in single quotes.
            strSQL = strSQL & " CODICEARTICOLO='" & Utility.ValidateString(If(CodiceProdotto, ""), MatchType.TipoStringaSQL) & "',"
            strSQL = strSQL & " DESCRIZIONEARTICOLO='" & Utility.ValidateString(If(DescrizioneProdotto, ""), MatchType.TipoStringaSQL) & "',"
            strSQL = strSQL & " UM='" & Utility.ValidateString(If(Um, ""), MatchType.TipoStringaSQL) & "',"
            ' Each decimal is rounded to 6 places, then converted with the current culture.
            ' Replace swaps a comma decimal separator for the dot SQL expects. For example,
            ' 12.3456789 becomes 12.345679, and under an Italian culture "12,345679" becomes
            ' "12.345679". Decimal.ToString() adds no thousands separator, so only the decimal
            ' comma is affected.
            strSQL = strSQL & " QUANTITA=" & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " PREZZO=" & Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " SCONTO1=" & Math.Round(Sconto1, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " SCONTO2=" & Math.Round(Sconto2, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " SCONTO3=" & Math.Round(Sconto3, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " SCONTO4=" & Math.Round(Sconto4, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " SCONTO5=" & Math.Round(Sconto5, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " SCONTO6=" & Math.Round(Sconto6, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " SCONTO7=" & Math.Round(Sconto7, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " SCONTO8=" & Math.Round(Sconto8, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " SCONTO9=" & Math.Round(Sconto9, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " SCONTONC=" & Math.Round(ScontoNC, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " MAGAZZINO='" & Utility.ValidateString(If(Magazzino, ""), MatchType.TipoStringaSQL) & "',"
            strSQL = strSQL & " CODICEIVA=?,"
            strSQL = strSQL & " RIFERIMENTICLIENTE='" & Utility.ValidateString(If(Riferimenti, ""), MatchType.TipoStringaSQL) & "',"
            strSQL = strSQL & " DATARIFERIMENTICLIENTE=" & DataRiferimenti & ","
            strSQL = strSQL & " CAPOZONA='" & Utility.ValidateString(If(Capozona, ""), MatchType.TipoStringaSQL) & "',"
            strSQL = strSQL & " PROVVIGIONECAPOZONA=" & Math.Round(ProvvigioneCapozona, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " AGENTE='" & Utility.ValidateString(If(Agente, ""), MatchType.TipoStringaSQL) & "',"
            strSQL = strSQL & " PROVVIGIONEAGENTE=" & Math.Round(ProvvigioneAgente, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " NEGOZIO='" & Utility.ValidateString(If(Negozio, ""), MatchType.TipoStringaSQL) & "',"
            strSQL = strSQL & " PROVVIGIONENEGOZIO=" & Math.Round(ProvvigioneNegozio, 6).ToString.Replace(",", ".") & ","
            ' OMAGGIO and RICALCOLOPRZNETTO are stored as the integers that
            ' Utility.Convert_BooleanToInt returns, not as boolean text. The note table in this
            ' file works differently and uses 'true'/'false' strings.
            strSQL = strSQL & " OMAGGIO=" & Utility.Convert_BooleanToInt(Omaggio) & ","
            strSQL = strSQL & " RICALCOLOPRZNETTO=" & Utility.Convert_BooleanToInt(RicalcoloPrzNetto) & ","
            strSQL = strSQL & " VATOT=" & Math.Round(VaTot, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " CAMBIO=" & Math.Round(Cambio, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " VATOTVA=" & Math.Round(VaTotVA, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " PROMOZIONE=" & Promozione & ","
            strSQL = strSQL & " KKIT=" & KKit & ","

            strSQL = strSQL & " DIMENSLUN=" & Math.Round(dimensLun, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " DIMENSLAR=" & Math.Round(dimensLar, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " DIMENSALT=" & Math.Round(dimensAlt, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " VOLUME=" & Math.Round(volume, 6).ToString.Replace(",", ".") & ","

            strSQL = strSQL & " DIMENSIONI='" & Utility.ValidateString(If(dimensioni, ""), MatchType.TipoStringaSQL) & "',"
            strSQL = strSQL & " UMVEN='" & Utility.ValidateString(If(UMVendita, ""), MatchType.TipoStringaSQL) & "',"
            strSQL = strSQL & " QTAVEN=" & Math.Round(QuantitaVendita, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " PRZVEN=" & Math.Round(PrezzoVendita, 6).ToString.Replace(",", ".") & ","

            strSQL = strSQL & " COMMESSA='" & Utility.ValidateString(If(Commessa, ""), MatchType.TipoStringaSQL) & "',"
            strSQL = strSQL & " DATACONSPREVISTA=" & DataConsegnaPrevista & ","

            ' This is the only SET item without a trailing comma. Any column appended after it
            ' needs a comma added to this line first.
            strSQL = strSQL & " PRZNETTOLISTINO=" & Math.Round(PrezzoNettoListino, 6).ToString.Replace(",", ".")

            ' The row is matched on its own key alone, with no check on the offer it belongs to.
            strSQL = strSQL & " WHERE CHIAVE=" & ChiaveRiga

            ' The command is bound to the transaction passed in. A command run on a connection
            ' with an open transaction must carry that transaction.
            oRecord = New OdbcCommand(strSQL, DBdata, DBdataTran)
            oRecord.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            oRecord.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            oRecord.Parameters.AddWithValue("@ELEMENTO", If(Intestatario, ""))
            oRecord.Parameters.AddWithValue("@VALUTA", If(Valuta, ""))
            oRecord.Parameters.AddWithValue("@CLIENTEFATTURAZIONE", If(ClienteFatturazione, ""))
            oRecord.Parameters.AddWithValue("@CODICEIVA", If(CodiceIva, ""))
            ' ExecuteNonQuery returns the number of affected records. Zero (no row has that key)
            ' and more than one are both treated as failure. The exception is caught just below
            ' and becomes a False return.
            If oRecord.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaRigaOffertaVendita_Dati")
            End If

            'Tutto Ok
            Return True

        Catch ex As Exception
            ' Both database errors and the row-count exception end here. Nothing is rolled back,
            ' so the caller must undo the transaction when it sees False.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Standalone form: it owns its connection and transaction, and commits only when the
    ''' transactional overload reports success. On any failure everything deleted so far is rolled
    ''' back.
    ''' </summary>
    Public Function EliminaRigheOffertaDaPromozione(ByVal ChiaveOfferta As Integer, ByVal ChiaveDettaglioPromozione As Integer, ByVal AggiornaTestata As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            'Apro la connessione al DB
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            'Inizio la transazione di inserimento
            DBdataTran = DBdata.BeginTransaction

            'Elimino le righe collegate ad una promozione con disattivazione differita
            If Not EliminaRigheOffertaDaPromozione(DBdata, DBdataTran, ChiaveOfferta, ChiaveDettaglioPromozione, AggiornaTestata) Then
                ' The inner overload reports failure as False rather than throwing. Raising here
                ' sends control to the Catch, which performs the rollback.
                Throw New Exception("er_EliminaRigheOffertaDaPromozione")
            End If

            'Eseguo la commit
            DBdataTran.Commit()
            ' The connection is closed right after commit. The Finally block below also covers the
            ' case where an earlier step failed.
            DBdata.Close()

            'Tutto Ok
            Return True

        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, so a rollback is
            ' attempted only when a transaction was actually started.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Runs on both the success and failure paths. It closes the connection whenever it is
            ' still open, for example when Open succeeded but a later step threw.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Reads all rows of the offer through RecuperaRigheOffertaVendita and deletes, one by one with
    ''' EliminaRigaOffertaVendita, every row whose Promozione equals ChiaveDettaglioPromozione. The
    ''' header is refreshed only afterwards, once. For example, rows with Promozione 0, 7, 7, 9 and
    ''' ChiaveDettaglioPromozione = 7 lose the two rows marked 7. With no match nothing is deleted
    ''' and the result is still True.
    ''' </summary>
    Public Function EliminaRigheOffertaDaPromozione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOfferta As Integer, ByVal ChiaveDettaglioPromozione As Integer, ByVal AggiornaTestata As Boolean) As Boolean
        Try
            'Leggo tutte le righe offerta
            Dim ArrRighe = RecuperaRigheOffertaVendita(DBdata, DBdataTran, ChiaveOfferta, True, FunzioniCommenti.ModalitaRestituzioneNota.Html, "")

            For Each oRigaTemp In ArrRighe
                ' Each element is cast to RigaOfferta. An element of another type makes CType
                ' throw, and that exception ends in the Catch below.
                Dim oRiga = CType(oRigaTemp, FunzioniOfferteVendita.RigaOfferta)
                If oRiga.Promozione = ChiaveDettaglioPromozione Then
                    'Elimino la riga offerta
                    If Not EliminaRigaOffertaVendita(DBdata, DBdataTran, oRiga, False) Then
                        Throw New Exception("er_EliminaRigaOffertaVendita")
                    End If
                End If
            Next

            'Aggiorno la testata se richiesto
            If AggiornaTestata Then
                ' The header is updated once after all deletions, not per row, and only when
                ' AggiornaTestata is set. It is also updated when no row matched.
                If Not AggiornaTestataOffertaVendita(DBdata, DBdataTran, ChiaveOfferta) Then
                    Throw New Exception("er_AggiornaTestataOffertaVendita")
                End If
            End If

            'Tutto Ok
            Return True

        Catch ex As Exception
            ' The error is logged and False is returned with no rollback here. The standalone
            ' overload, or another caller, must undo the transaction.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Read-only standalone form: it opens its own connection, starts no transaction, and passes
    ''' Nothing as the transaction to the core overload. The core overload catches its own errors,
    ''' so this Catch mainly reports failures to open the connection.
    ''' </summary>
    Public Function PrelevaNoteRigaInTransito(ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' Reading needs no transaction. The variable exists only because the core overload
            ' takes the transaction ByRef.
            Dim DBdataTran As OdbcTransaction = Nothing
            Dim Risult = PrelevaNoteRigaInTransito(DBdata, DBdataTran, ChiaveRiga, ModalitaRestituzione)

            ' The connection is closed before the result is returned. The Finally block repeats
            ' the close only if it is still open.
            DBdata.Close()

            Return Risult

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses a connection the caller already opened. It does not open or close it, and it runs
    ''' without a transaction.
    ''' </summary>
    Public Function PrelevaNoteRigaInTransito(ByRef DBdata As OdbcConnection, ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Dim Risult = PrelevaNoteRigaInTransito(DBdata, DBdataTran, ChiaveRiga, ModalitaRestituzione)

            Return Risult

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Core read: fetches every note of one in-transit row from dt_offven_tran_note, filtered on
    ''' CHIAVERIGA. It asks FunzioniCommenti.PrelevaNote for the note type and the six "riporta su"
    ''' flags along with the note, in the form set by ModalitaRestituzione. Returns Nothing on
    ''' error.
    ''' </summary>
    Public Function PrelevaNoteRigaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            ' The empty list is replaced by PrelevaNote's result. Whether the method returns an
            ' empty list or Nothing when no note exists therefore depends on PrelevaNote.
            Dim Ritorno As New ArrayList

            Dim FunzCommenti As New FunzioniCommenti(Login)

            Dim WhereFields As New System.Collections.Specialized.StringCollection
            ' The filter is a literal condition. ChiaveRiga 42, for example, gives
            ' "CHIAVERIGA=42".
            WhereFields.Add("CHIAVERIGA=" & ChiaveRiga)

            Dim FieldsToReturn As New System.Collections.Specialized.StringCollection
            ' The same seven columns are listed again in RecuperaNotaRigaInTransito and written by
            ' the insert and modify methods. A new flag column has to be added in all four places.
            FieldsToReturn.Add("TIPONOTA")
            FieldsToReturn.Add("RIPORTASUOFFERTA")
            FieldsToReturn.Add("RIPORTASUORDINE")
            FieldsToReturn.Add("RIPORTASUALLESTIMENTO")
            FieldsToReturn.Add("RIPORTASUDDT")
            FieldsToReturn.Add("RIPORTASUFATTURA")
            FieldsToReturn.Add("RIPORTASUORDINEPRODUZIONE")

            Ritorno = FunzCommenti.PrelevaNote(DBdata, DBdataTran, "dt_offven_tran_note", ModalitaRestituzione, WhereFields, FieldsToReturn, True, "", "TIPONOTA,CHIAVE")

            Return Ritorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Standalone form that reads one note by its own key. It opens and closes its own connection
    ''' and uses no transaction.
    ''' </summary>
    Public Function RecuperaNotaRigaInTransito(ByVal ChiaveNota As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As FunzioniCommenti.Nota
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim DBdataTran As OdbcTransaction = Nothing
            Dim Risult = RecuperaNotaRigaInTransito(DBdata, DBdataTran, ChiaveNota, ModalitaRestituzione)

            DBdata.Close()

            Return Risult

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Uses a connection the caller already opened and leaves it open. It runs without a
    ''' transaction.
    ''' </summary>
    Public Function RecuperaNotaRigaInTransito(ByRef DBdata As OdbcConnection, ByVal ChiaveNota As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As FunzioniCommenti.Nota
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Dim Risult = RecuperaNotaRigaInTransito(DBdata, DBdataTran, ChiaveNota, ModalitaRestituzione)

            Return Risult

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Core read of a single note. It filters on the note's own CHIAVE, not on the row key, and
    ''' returns the one FunzioniCommenti.Nota that PrelevaNota produces, or Nothing on error.
    ''' </summary>
    Public Function RecuperaNotaRigaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As FunzioniCommenti.Nota
        Try
            Dim FunzCommenti As New FunzioniCommenti(Login)

            Dim WhereFields As New System.Collections.Specialized.StringCollection
            ' ChiaveNota 15, for example, gives the condition "CHIAVE=15".
            WhereFields.Add("CHIAVE=" & ChiaveNota)

            Dim FieldsToReturn As New System.Collections.Specialized.StringCollection
            FieldsToReturn.Add("TIPONOTA")
            FieldsToReturn.Add("RIPORTASUOFFERTA")
            FieldsToReturn.Add("RIPORTASUORDINE")
            FieldsToReturn.Add("RIPORTASUALLESTIMENTO")
            FieldsToReturn.Add("RIPORTASUDDT")
            FieldsToReturn.Add("RIPORTASUFATTURA")
            FieldsToReturn.Add("RIPORTASUORDINEPRODUZIONE")

            Dim Risult = FunzCommenti.PrelevaNota(DBdata, DBdataTran, "dt_offven_tran_note", ModalitaRestituzione, WhereFields, FieldsToReturn, True, Nothing)

            Return Risult

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Transactional standalone form of the insert. It commits only when the core overload returns
    ''' True and otherwise rolls back.
    ''' </summary>
    Public Function InserisciNotaRigaInTransito(ByVal ChiaveRiga As Integer, ByVal Nota As String, ByVal TipoNota As FunzioniCommenti.TipoNota, ByVal RiportaNotaSuOfferta As Boolean, ByVal RiportaNotaSuOrdine As Boolean, ByVal RiportaNotaSuAllestimento As Boolean, ByVal RiportaNotaSuDDT As Boolean, ByVal RiportaNotaSuFattura As Boolean, ByVal RiportaNotaSuOdp As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If Not InserisciNotaRigaInTransito(DBdata, DBdataTran, ChiaveRiga, Nota, TipoNota, RiportaNotaSuOfferta, RiportaNotaSuOrdine, RiportaNotaSuAllestimento, RiportaNotaSuDDT, RiportaNotaSuFattura, RiportaNotaSuOdp) Then
                Throw New Exception("er_InserisciNotaRigaInTransito")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If Not IsNothing(DBdataTran) Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Core insert: builds a Hashtable mapping column names to values for the new note, and passes
    ''' it with the note text to FunzioniCommenti.InserisciNuovoCommento for table
    ''' dt_offven_tran_note. Adding the same key twice to the Hashtable would throw, so each column
    ''' appears once.
    ''' </summary>
    Public Function InserisciNotaRigaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal Nota As String, ByVal TipoNota As FunzioniCommenti.TipoNota, ByVal RiportaNotaSuOfferta As Boolean, ByVal RiportaNotaSuOrdine As Boolean, ByVal RiportaNotaSuAllestimento As Boolean, ByVal RiportaNotaSuDDT As Boolean, ByVal RiportaNotaSuFattura As Boolean, ByVal RiportaNotaSuOdp As Boolean) As Boolean
        Try
            Dim FunzCommenti As New FunzioniCommenti(Login)

            Dim NewStructuredNota As New Hashtable
            NewStructuredNota.Add("CHIAVERIGA", ChiaveRiga)
            ' In Visual Basic, CStr on an enum yields its underlying number as text, so
            ' Integer.Parse stores the numeric value of TipoNota, not the member name.
            NewStructuredNota.Add("TIPONOTA", Integer.Parse(CStr(TipoNota)))
            ' Boolean.ToString gives "True"/"False" regardless of culture. Lowercasing stores
            ' "true"/"false", the same text ModificaNotaRigaInTransito writes, so inserted and
            ' edited notes share one representation.
            NewStructuredNota.Add("RIPORTASUOFFERTA", RiportaNotaSuOfferta.ToString.ToLower)
            NewStructuredNota.Add("RIPORTASUORDINE", RiportaNotaSuOrdine.ToString.ToLower)
            NewStructuredNota.Add("RIPORTASUALLESTIMENTO", RiportaNotaSuAllestimento.ToString.ToLower)
            NewStructuredNota.Add("RIPORTASUDDT", RiportaNotaSuDDT.ToString.ToLower)
            NewStructuredNota.Add("RIPORTASUFATTURA", RiportaNotaSuFattura.ToString.ToLower)
            NewStructuredNota.Add("RIPORTASUORDINEPRODUZIONE", RiportaNotaSuOdp.ToString.ToLower)

            ' Any result of zero or below counts as a failed insert. A positive result is accepted
            ' as success.
            If FunzCommenti.InserisciNuovoCommento(DBdata, DBdataTran, "dt_offven_tran_note", NewStructuredNota, Nota, True, "", False, "", False) <= 0 Then
                Throw New Exception("er_InserisciNuovoCommento")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Transactional standalone form of the note edit. It commits only when the core overload
    ''' returns True and otherwise rolls back.
    ''' </summary>
    Public Function ModificaNotaRigaInTransito(ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal RiportaNotaSuOfferta As Boolean, ByVal RiportaNotaSuOrdine As Boolean, ByVal RiportaNotaSuAllestimento As Boolean, ByVal RiportaNotaSuDDT As Boolean, ByVal RiportaNotaSuFattura As Boolean, ByVal RiportaNotaSuOdp As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If Not ModificaNotaRigaInTransito(DBdata, DBdataTran, ChiaveNota, Nota, RiportaNotaSuOfferta, RiportaNotaSuOrdine, RiportaNotaSuAllestimento, RiportaNotaSuDDT, RiportaNotaSuFattura, RiportaNotaSuOdp) Then
                Throw New Exception("er_ModificaNotaRigaInTransito")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If Not IsNothing(DBdataTran) Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Core edit: replaces the text and the six flags of the note with key ChiaveNota through
    ''' FunzioniCommenti.ModificaCommento. The note type is not a parameter, so it cannot be changed
    ''' here.
    ''' </summary>
    Public Function ModificaNotaRigaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal RiportaNotaSuOfferta As Boolean, ByVal RiportaNotaSuOrdine As Boolean, ByVal RiportaNotaSuAllestimento As Boolean, ByVal RiportaNotaSuDDT As Boolean, ByVal RiportaNotaSuFattura As Boolean, ByVal RiportaNotaSuOdp As Boolean) As Boolean
        Try
            Dim FunzCommenti As New FunzioniCommenti(Login)

            Dim CampiCondizione As New Specialized.StringCollection
            ' Each flag is passed as a "COLUMN='value'" string. For example, RiportaNotaSuOfferta
            ' = True gives "RIPORTASUOFFERTA='true'", the same quoted lowercase text the insert
            ' stores.
            CampiCondizione.Add("RIPORTASUOFFERTA='" & RiportaNotaSuOfferta.ToString.ToLower & "'")
            CampiCondizione.Add("RIPORTASUORDINE='" & RiportaNotaSuOrdine.ToString.ToLower & "'")
            CampiCondizione.Add("RIPORTASUALLESTIMENTO='" & RiportaNotaSuAllestimento.ToString.ToLower & "'")
            CampiCondizione.Add("RIPORTASUDDT='" & RiportaNotaSuDDT.ToString.ToLower & "'")
            CampiCondizione.Add("RIPORTASUFATTURA='" & RiportaNotaSuFattura.ToString.ToLower & "'")
            CampiCondizione.Add("RIPORTASUORDINEPRODUZIONE='" & RiportaNotaSuOdp.ToString.ToLower & "'")

            ' A False result from ModificaCommento is turned into an exception, which the Catch
            ' below converts back into a False return.
            If Not FunzCommenti.ModificaCommento(DBdata, DBdataTran, "dt_offven_tran_note", ChiaveNota, Nota, CampiCondizione, False, True) Then
                Throw New Exception("er_ModificaCommento")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Transactional standalone form of the note deletion. It commits only when the core overload
    ''' succeeds.
    ''' </summary>
    Public Function EliminaNotaRigaInTransito(ByVal ChiaveNota As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If Not EliminaNotaRigaInTransito(DBdata, DBdataTran, ChiaveNota) Then
                Throw New Exception("er_EliminaNotaRigaInTransito")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If Not IsNothing(DBdataTran) Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Core deletion: removes the dt_offven_tran_note record whose CHIAVE equals ChiaveNota,
    ''' through FunzioniCommenti.EliminaCommento.
    ''' </summary>
    Public Function EliminaNotaRigaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer) As Boolean

        Try
            Dim FunzCommenti As New FunzioniCommenti(Login)

            Dim WhereFields As New System.Collections.Specialized.StringCollection
            WhereFields.Add("CHIAVE=" & ChiaveNota)

            ' A False result from EliminaCommento is turned into an exception and then reported as
            ' False after logging. The rollback is left to the caller.
            If Not FunzCommenti.EliminaCommento(DBdata, DBdataTran, "dt_offven_tran_note", WhereFields) Then
                Throw New Exception("er_EliminaCommento")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Follows the same pattern as PrelevaNoteRigaInTransito: it opens its own connection, starts
    ''' no transaction, delegates to the overload that takes a connection and a transaction, and
    ''' closes the connection before returning.
    ''' </summary>
    Public Function RecuperaNoteRigaOfferta(ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim DBdataTran As OdbcTransaction = Nothing
            Dim Ritorno = RecuperaNoteRigaOfferta(DBdata, DBdataTran, ChiaveRiga, ModalitaRestituzione)

            DBdata.Close()

            Return Ritorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Passes Nothing directly as the transaction. The caller's connection must already be open and
    ''' is left open.
    ''' </summary>
    Public Function RecuperaNoteRigaOfferta(ByRef DBdata As OdbcConnection, ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            Dim Ritorno = RecuperaNoteRigaOfferta(DBdata, Nothing, ChiaveRiga, ModalitaRestituzione)
            Return Ritorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


End Class
