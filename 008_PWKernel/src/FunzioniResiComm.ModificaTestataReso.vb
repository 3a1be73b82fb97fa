' Edits, archives and deletes return headers stored in dt_resi_head, together with the
' delivery-note keys and pickup details kept on them. Each operation has two overloads. One opens
' its own connection and transaction on Login.DBAziendaString, calls the other, then commits or
' rolls back. The other runs on a connection and transaction supplied by the caller, so several
' operations can share one transaction. Inner overloads log failures through Utility.LogRecord and
' return False, and each wrapper turns that False into an exception so it reaches its rollback.
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Imports System.Web
Imports System.IO

Imports System.Net.Mail
Imports Ionic.Zip
Imports System.Security.Cryptography
Imports PWPasswordManager.PasswordManager

Partial Public Class FunzioniResiComm
    ''' <summary>
    ''' apre la connessione e la transazione, infine la chiude.
    ''' </summary>
    Public Function ModificaTestataReso(ByVal Chiave As Integer, ByVal Data As Integer, ByVal Cliente As String, ByVal ClienteFatturazione As String, ByVal Numero As String, ByVal Causale As String, ByVal MagaRic As String, ByVal MagaOk As String, ByVal MagaRot As String, ByVal MagaRip As String, ByVal Valuta As String, ByVal CambioUtilizzato As Decimal, ByVal Categoria As String) As Boolean
        ' The wrapper owns this connection and transaction and the overload below runs inside
        ' them, so its changes are committed together or, when it returns False, rolled back
        ' together.
        Dim CnAzienda As New OdbcConnection
        Dim TrnAzienda As OdbcTransaction = Nothing
        Try
            CnAzienda.ConnectionString = Login.DBAziendaString
            CnAzienda.Open()
            TrnAzienda = CnAzienda.BeginTransaction

            ' The overload reports failure by returning False, not by throwing, so this throw is
            ' what sends control to the Catch and its rollback; the overload has already logged
            ' its own error and the Catch logs this one as well.
            If ModificaTestataReso(CnAzienda, TrnAzienda, Chiave, Data, Cliente, ClienteFatturazione, Numero, Causale, MagaRic, MagaOk, MagaRot, MagaRip, Valuta, CambioUtilizzato, Categoria) = False Then Throw New Exception("Er_Edit")

            TrnAzienda.Commit()
            CnAzienda.Close()

            Return True
        Catch ex As Exception
            ' TrnAzienda is still Nothing when Open or BeginTransaction failed, so Rollback is
            ' only attempted on a transaction that was actually started.
            If TrnAzienda IsNot Nothing Then
                TrnAzienda.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Covers every path that did not reach Close, such as an exception or a failed Commit;
            ' after a successful commit the connection is already closed and nothing happens here.
            If CnAzienda.State <> ConnectionState.Closed Then CnAzienda.Close()
        End Try
    End Function
    ''' <summary>
    ''' non apre transazione, gestire in funzione chiamante apertura e chisura
    ''' </summary>
    Public Function ModificaTestataReso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Data As Integer, ByVal Cliente As String, ByVal ClienteFatturazione As String, ByVal Numero As String, ByVal Causale As String, ByVal MagaRic As String, ByVal MagaOk As String, ByVal MagaRot As String, ByVal MagaRip As String, ByVal Valuta As String, ByVal CambioUtilizzato As Decimal, ByVal Categoria As String) As Boolean
        Try
            ' The stored header is read first, inside the caller's transaction, to make sure
            ' Chiave exists and to compare its causale with the new one further down; a result
            ' whose Chiave is zero or less makes the call fail.
            Dim Reso As TestataReso = RecuperaTestataReso(DBdata, DBdataTran, Chiave)
            If Reso.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataReso_" & Chiave)

            ' ODBC placeholders are positional, so the values added with AddWithValue below must
            ' follow the order of the ? marks in this statement, from PWUTENTE to CATEGORIA; the
            ' names given to them play no part in matching. DATA, CAMBIO and CHIAVE are written
            ' into the text instead.
            Dim strSQL As String = "UPDATE dt_resi_head SET"
            strSQL = strSQL & " PWDATA=CURRENT_TIMESTAMP,"
            strSQL = strSQL & " PWUTENTE=?,"
            strSQL = strSQL & " PWPROGRAMMA=?,"
            strSQL = strSQL & " DATA=" & Data & ","
            strSQL = strSQL & " CLIENTE=?,"
            strSQL = strSQL & " CLIENTEFATTURAZIONE=?,"
            strSQL = strSQL & " NUMERO=?,"
            strSQL = strSQL & " CAUSALE=?,"
            strSQL = strSQL & " MAGARICE=?,"
            strSQL = strSQL & " MAGAOK=?,"
            strSQL = strSQL & " MAGAROT=?,"
            strSQL = strSQL & " MAGARIP=?,"
            strSQL = strSQL & " VALUTA=?,"
            ' Rounded to six decimals and given a dot separator whatever the current culture:
            ' 1.23456789 becomes 1.234568, which a comma-decimal culture would print as "1,234568"
            ' before the Replace.
            strSQL = strSQL & " CAMBIO=" & Math.Round(CambioUtilizzato, 6).ToString.Replace(",", ".") & ","
            ' Saving the header through this method always resets the archived flag to 0, so an
            ' edited return is no longer archived.
            strSQL = strSQL & " ARCHIVIATO=0,"
            strSQL = strSQL & " CATEGORIA=?"
            strSQL = strSQL & " WHERE CHIAVE=" & Chiave

            Dim DbCommand As New OdbcCommand
            ' With a transaction the command must be created with it to run inside it; with
            ' Nothing it runs directly on the connection.
            If DBdataTran Is Nothing Then
                DbCommand = New OdbcCommand(strSQL, DBdata)
            Else
                DbCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            ' Concatenating with "" turns a Nothing string into an empty one, so null arguments
            ' are stored as empty text rather than sent as null parameters.
            DbCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            DbCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            DbCommand.Parameters.AddWithValue("@CLIENTE", Cliente & "")
            DbCommand.Parameters.AddWithValue("@CLIENTEFATTURAZIONE", ClienteFatturazione & "")
            DbCommand.Parameters.AddWithValue("@NUMERO", Numero & "")
            DbCommand.Parameters.AddWithValue("@CAUSALE", Causale & "")
            DbCommand.Parameters.AddWithValue("@MAGARICE", MagaRic & "")
            DbCommand.Parameters.AddWithValue("@MAGAOK", MagaOk & "")
            DbCommand.Parameters.AddWithValue("@MAGAROT", MagaRot & "")
            DbCommand.Parameters.AddWithValue("@MAGARIP", MagaRip & "")
            DbCommand.Parameters.AddWithValue("@VALUTA", Valuta & "")
            DbCommand.Parameters.AddWithValue("@CATEGORIA", Categoria & "")

            ' Exactly one affected row counts as success; zero or more than one throws and the
            ' method returns False.
            If DbCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_updateResi_" & Chiave)

            ' The numbering counter is dealt with in both branches: when the causale changed, the
            ' counter configured for the new causale is set from Numero, otherwise
            ' SbloccaContatore is called. The comparison is on the raw strings, so a difference
            ' only in case or spacing counts as a change.
            If Reso.causale <> Causale Then
                Dim FunzioniA As New FunzioniAnagrafiche(Login)
                Dim funzioni As New FunzioniPegasoWeb(Login)
                Dim CausAcq As FunzioniAnagrafiche.CausaleAcquisto = FunzioniA.RecuperaCausaleAcquisto(DBdata, DBdataTran, Causale)
                ' If() maps a Nothing code to "", so a missing or blank code fails the call here
                ' instead of raising a null reference on Trim.
                If If(CausAcq.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaCausaleAcquisto_" & Causale)

                Dim conn As ArrayList

                ' The configuration is looked up for document type "RESCOM" and the purchase
                ' causale's type and code; only the first value of the returned collection is
                ' used, and it must hold at least one entry.
                conn = funzioni.recuperaConfNumDocDaCausale(DBdata, DBdataTran, "RESCOM", FunzioniAnagrafiche.TipoCausale.Nessuno, CausAcq.TipoCausale, CausAcq.Codice).Values(0)
                If conn.Count = 0 Then Throw New Exception("er_recuperaConfNumDocDaCausale_RESCOM")

                ' The first four characters of Data's decimal text are passed with Numero and the
                ' configuration; a Data value with fewer than four characters makes Substring
                ' throw, which ends in a False return.
                If SettaContatoreNumeroResoComm(DBdata, DBdataTran, Numero, Data.ToString.Substring(0, 4), conn) = False Then Throw New Exception("er_SettaContatoreNumeroResoComm")
            Else
                ' The literal "SessionID" is passed together with False; a False result aborts the
                ' edit like any other step.
                If SbloccaContatore(DBdata, DBdataTran, False, "SessionID") = False Then Throw New Exception("er_SbloccaContatore")
            End If
            ' Both the update and the counter step succeeded; committing is left to the caller.
            Return True
        Catch ex As Exception
            ' Every failure, including the deliberate throws above, is logged with the current
            ' user and reported as False; the caller's transaction stays open for the caller to
            ' roll back.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    Public Function ModificaDatiRitiroReso(ByVal Chiave As Integer, ByVal VettoreRitiro As String, ByVal ContattoRitiro As Integer, ByVal DataOraRitiro As Date, ByVal DescNaturaMerce As String, ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal, ByVal TotaleColli As Integer, ByVal ColliSfusi As Integer, ByVal Pallet As Integer, ByVal PesoPallet As Decimal, ByVal TotaleVolume As Decimal, ByVal OraInizioApertura1 As Decimal, ByVal OraFineApertura1 As Decimal, ByVal OraInizioApertura2 As Decimal, ByVal OraFineApertura2 As Decimal) As Boolean
        ' Same own-connection pattern as the ModificaTestataReso wrapper: open, begin, delegate,
        ' commit, and roll back on any failure.
        Dim CnAzienda As New OdbcConnection
        Dim TrnAzienda As OdbcTransaction = Nothing
        Try
            CnAzienda.ConnectionString = Login.DBAziendaString
            CnAzienda.Open()
            TrnAzienda = CnAzienda.BeginTransaction

            If ModificaDatiRitiroReso(CnAzienda, TrnAzienda, Chiave, VettoreRitiro, ContattoRitiro, DataOraRitiro, DescNaturaMerce, PesoNetto, PesoLordo, TotaleColli, ColliSfusi, Pallet, PesoPallet, TotaleVolume, OraInizioApertura1, OraFineApertura1, OraInizioApertura2, OraFineApertura2) = False Then Throw New Exception("Er_Edit")

            TrnAzienda.Commit()
            CnAzienda.Close()

            Return True
        Catch ex As Exception
            If TrnAzienda IsNot Nothing Then
                TrnAzienda.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If CnAzienda.State <> ConnectionState.Closed Then CnAzienda.Close()
        End Try
    End Function
    ''' <summary>
    ''' non apre transazione, gestire in funzione chiamante apertura e chiusura
    ''' </summary>
    Public Function ModificaDatiRitiroReso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal VettoreRitiro As String, ByVal ContattoRitiro As Integer, ByVal DataOraRitiro As Date, ByVal DescNaturaMerce As String, ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal, ByVal TotaleColli As Integer, ByVal ColliSfusi As Integer, ByVal Pallet As Integer, ByVal PesoPallet As Decimal, ByVal TotaleVolume As Decimal, ByVal OraInizioApertura1 As Decimal, ByVal OraFineApertura1 As Decimal, ByVal OraInizioApertura2 As Decimal, ByVal OraFineApertura2 As Decimal) As Boolean
        Try
            ' Unlike ModificaTestataReso, only the two audit columns go through parameters; every
            ' other value is written into the SQL text, which is why numbers and the date are
            ' formatted independently of culture below. ARCHIVIATO is left untouched here.
            Dim strSQL As String = "UPDATE dt_resi_head SET"
            strSQL = strSQL & " PWDATA=CURRENT_TIMESTAMP,"
            strSQL = strSQL & " PWUTENTE=?,"
            strSQL = strSQL & " PWPROGRAMMA=?,"

            ' Text values go through Utility.ValidateString and are wrapped in single quotes
            ' inside the statement.
            strSQL = strSQL & " VETTORE='" & Utility.ValidateString(VettoreRitiro, MatchType.Syntax) & "',"
            strSQL = strSQL & " CONTATTORITIRO=" & ContattoRitiro & ","
            ' The invariant culture with an explicit pattern gives the same text whatever the
            ' server's regional settings are.
            strSQL = strSQL & " DATAORARITIRO='" & DataOraRitiro.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"

            strSQL = strSQL & " DESCNATURAMERCE='" & Utility.ValidateString(DescNaturaMerce, MatchType.Syntax) & "',"
            ' Each decimal is rounded to six places and any comma becomes a dot, e.g. 12.5 is
            ' written as 12.5 even where the culture would print "12,5".
            strSQL = strSQL & " PESONETTO=" & Math.Round(PesoNetto, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " PESOLORDO=" & Math.Round(PesoLordo, 6).ToString.Replace(",", ".") & ","
            ' Integers need no conversion because their text never contains a decimal separator.
            strSQL = strSQL & " TOTALECOLLI=" & TotaleColli & ","
            strSQL = strSQL & " COLLISFUSI=" & ColliSfusi & ","
            strSQL = strSQL & " PALLET=" & Pallet & ","
            strSQL = strSQL & " PESOPALLET=" & Math.Round(PesoPallet, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " TOTALEVOLUME=" & Math.Round(TotaleVolume, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " ORAINAP1=" & Math.Round(OraInizioApertura1, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " ORAFINAP1=" & Math.Round(OraFineApertura1, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " ORAINAP2=" & Math.Round(OraInizioApertura2, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " ORAFINAP2=" & Math.Round(OraFineApertura2, 6).ToString.Replace(",", ".")
            strSQL = strSQL & " WHERE CHIAVE=" & Chiave

            Dim DbCommand As New OdbcCommand
            If DBdataTran Is Nothing Then
                DbCommand = New OdbcCommand(strSQL, DBdata)
            Else
                DbCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            DbCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            DbCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")

            ' Same rule as the header edit: exactly one affected row, otherwise the method logs
            ' and returns False.
            If DbCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_updateResi_" & Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function EliminaTestataReso(ByVal Chiave As Integer) As Boolean
        Dim CnAzienda As New OdbcConnection
        Dim TrnAzienda As OdbcTransaction = Nothing
        Try
            CnAzienda.ConnectionString = Login.DBAziendaString
            CnAzienda.Open()
            TrnAzienda = CnAzienda.BeginTransaction

            ' A False from the overload becomes an exception, so the company transaction rolls
            ' back every deletion the overload made.
            If EliminaTestataReso(CnAzienda, TrnAzienda, Chiave) = False Then Throw New Exception("Er_EliminaReso_" & Chiave)

            TrnAzienda.Commit()
            CnAzienda.Close()

            Return True
        Catch ex As Exception
            If TrnAzienda IsNot Nothing Then
                TrnAzienda.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If CnAzienda.State <> ConnectionState.Closed Then CnAzienda.Close()
        End Try
    End Function
    ''' <summary>
    ''' non apre transazione, gestire in funzione chiamante apertura e chisura
    ''' </summary>
    Public Function EliminaTestataReso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef Chiave As Integer) As Boolean
        ' This method opens and owns its own connection and transaction on Login.DBArchivioString,
        ' used only for the attachments; they are committed at the end of this method and not by
        ' the caller, so the archive side is final once this returns True, independently of what
        ' the caller does with the company transaction.
        Dim CnArchivio As New OdbcConnection
        Dim TrnArchivio As OdbcTransaction = Nothing
        Try
            Dim cols As Collections.Specialized.StringCollection = Nothing
            CnArchivio.ConnectionString = Login.DBArchivioString
            CnArchivio.Open()
            TrnArchivio = CnArchivio.BeginTransaction
            ' Dependent records are removed before the header in this order: attachments,
            ' communications, comments, rows, analysis, notifications. The first step that fails
            ' throws and skips all later ones.
            Dim AllegatiReso As ArrayList = RecuperaAllegati(DBdata, DBdataTran, Chiave, Nothing)
            For Each allegato As AllegatoReso In AllegatiReso
                ' The empty Then branch means: continue when EliminaAllegato returns True, throw
                ' otherwise; the same shape is used for every loop below.
                If EliminaAllegato(DBdata, DBdataTran, CnArchivio, TrnArchivio, allegato.Chiave, True) Then
                Else
                    Throw New Exception("er_EliminaAllegatoReso_" & allegato.Chiave)
                End If
            Next

            Dim Comunicazioni As ArrayList = RecuperaComunicazioniResoComm(DBdata, DBdataTran, Chiave)
            ' The Count check only skips a loop that would do nothing on an empty list anyway.
            If Comunicazioni.Count > 0 Then
                For Each com As ComunicazioneResoComm In Comunicazioni
                    If EliminaComunicazioneResoComm(DBdata, DBdataTran, com.Chiave) Then
                    Else
                        Throw New Exception("er_EliminaComunicazioneResoComm_" & com.Chiave)
                    End If
                Next
            End If

            Dim Commenti As ArrayList = RecuperaCommenti(DBdata, DBdataTran, Chiave, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            ' Commenti is an untyped ArrayList, so commento is an Object and commento.Chiave is
            ' resolved late-bound at run time, which is also why the differently cased
            ' commento.chiave below reaches the same member.
            For Each commento In Commenti
                If EliminaCommento(DBdata, DBdataTran, commento.Chiave) Then
                Else
                    Throw New Exception("er_EliminaNotaAssociato_" & commento.chiave)
                End If
            Next

            Dim Righe As ArrayList = RecuperaRigheReso(DBdata, DBdataTran, Chiave)
            For Each Riga As RigaReso In Righe
                ' Each row is passed whole to EliminaRigaReso, not just its key.
                If EliminaRigaReso(DBdata, DBdataTran, Riga) Then
                Else
                    Throw New Exception("er_EliminaRigaReso_" & Riga.ChiaveRiga)
                End If
            Next

            ' The analysis is removed by the header key alone, after all rows are gone.
            If EliminaAnalisiReso(DBdata, DBdataTran, Chiave) Then
            Else
                Throw New Exception("er_EliminaAnalisiReso_" & Chiave)
            End If


            Dim ndel As Integer = 0
            cols = New Collections.Specialized.StringCollection

            ' Notifications are matched by origin program 'GestioneResiComm' and by KORIGINE
            ' holding the key as text, e.g. key 42 matches KORIGINE='42'.
            cols.Add("PROGRAMMAORIGINE='GestioneResiComm' and KORIGINE='" & Chiave & "'")
            ndel = Utility.DeleteRecord(DBdata, DBdataTran, "pw_notifiche", cols, True)
            ' Only a negative count fails, so a return with no notifications deletes zero rows and
            ' carries on.
            If ndel < 0 Then Throw New Exception("ErrDeleteNotificaResiComm_" & Chiave)

            cols = New Collections.Specialized.StringCollection

            cols.Add("CHIAVE=" & Chiave)
            ' The header delete must remove exactly one row; otherwise the method fails and the
            ' wrapper rolls back the company-side deletions made above.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_resi_head", cols, True) <> 1 Then Throw New Exception("Er_EliminaReso_" & Chiave)

            ' The archive transaction is committed only after the header delete succeeded, so
            ' attachment removals in the archive are kept only when every company-side step here
            ' went through.
            TrnArchivio.Commit()
            CnArchivio.Close()

            Return True
        Catch ex As Exception
            ' Only the archive transaction is rolled back here; the company transaction belongs to
            ' the caller.
            If TrnArchivio IsNot Nothing Then
                TrnArchivio.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If CnArchivio.State <> ConnectionState.Closed Then CnArchivio.Close()
        End Try
    End Function

    Public Function SettaArchiviato(ByVal Chiave As Integer, ByVal Archivia As Boolean) As Boolean
        Dim CnAzienda As New OdbcConnection
        Dim TrnAzienda As OdbcTransaction = Nothing
        Try
            CnAzienda.ConnectionString = Login.DBAziendaString
            CnAzienda.Open()
            TrnAzienda = CnAzienda.BeginTransaction

            ' A False from the overload is turned into an exception so the transaction is rolled
            ' back.
            If SettaArchiviato(CnAzienda, TrnAzienda, Chiave, Archivia) = False Then Throw New Exception("Er_SettaArchivia")

            TrnAzienda.Commit()
            CnAzienda.Close()

            Return True
        Catch ex As Exception
            If TrnAzienda IsNot Nothing Then
                TrnAzienda.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If CnAzienda.State <> ConnectionState.Closed Then CnAzienda.Close()
        End Try
    End Function
    ''' <summary>
    ''' non apre transazione, gestire in funzione chiamante apertura e chisura
    ''' </summary>
    Public Function SettaArchiviato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Archivia As Boolean) As Boolean
        Try
            ' Audit columns go through parameters, while the archived value is converted by
            ' Utility.Convert_BooleanToInt and written into the text.
            Dim strSQL As String = "UPDATE dt_resi_head SET"
            strSQL = strSQL & " PWDATA=CURRENT_TIMESTAMP,"
            strSQL = strSQL & " PWUTENTE=?,"
            strSQL = strSQL & " PWPROGRAMMA=?,"
            strSQL = strSQL & "ARCHIVIATO=" & Utility.Convert_BooleanToInt(Archivia)

            strSQL = strSQL & " WHERE CHIAVE=" & Chiave

            Dim DbCommand As New OdbcCommand
            If DBdataTran Is Nothing Then
                DbCommand = New OdbcCommand(strSQL, DBdata)
            Else
                DbCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            DbCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            DbCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")

            ' An exception without a message is thrown only to reach the logging Catch; zero or
            ' several affected rows both count as failure.
            If DbCommand.ExecuteNonQuery <> 1 Then Throw New Exception()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    Public Function SettaFlagInviatoDocRitiroVettore(ByVal Kreso As Integer, ByVal NewStato As Boolean) As Boolean
        Dim CnAzienda As New OdbcConnection
        Dim TrnAzienda As OdbcTransaction = Nothing
        Try
            CnAzienda.ConnectionString = Login.DBAziendaString
            CnAzienda.Open()
            TrnAzienda = CnAzienda.BeginTransaction
            ' Rit is returned below; at that point it is always True, because a False has already
            ' thrown.
            Dim Rit As Boolean = SettaFlagInviatoDocRitiroVettore(CnAzienda, TrnAzienda, Kreso, NewStato)
            If Rit = False Then Throw New Exception("er_SettaFlagInviatoDocRitiroVettore")

            TrnAzienda.Commit()
            CnAzienda.Close()

            Return Rit

        Catch ex As Exception
            If TrnAzienda IsNot Nothing Then
                TrnAzienda.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If CnAzienda.State <> ConnectionState.Closed Then CnAzienda.Close()
        End Try
    End Function
    Public Function SettaFlagInviatoDocRitiroVettore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Kreso As Integer, ByVal NewStato As Boolean) As Boolean
        Try
            Dim cols As Collections.Specialized.StringCollection
            cols = New Collections.Specialized.StringCollection
            cols.Add("CHIAVE=" & Kreso)
            ' Utility.SetFlag is given the table, NewStato, the INVIATOFILERITIRO column and the
            ' condition list; the call succeeds only when it returns 1.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_resi_head", NewStato, "INVIATOFILERITIRO", cols) <> 1 Then Throw New Exception("er_SetFlag")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function SettaNumeroDDT(ByVal Chiave As Integer, ByVal ChiaveDDT As Integer, ByVal magaRice As String) As Boolean
        Dim CnAzienda As New OdbcConnection
        Dim TrnAzienda As OdbcTransaction = Nothing
        Try
            CnAzienda.ConnectionString = Login.DBAziendaString
            CnAzienda.Open()
            TrnAzienda = CnAzienda.BeginTransaction

            If SettaNumeroDDT(CnAzienda, TrnAzienda, Chiave, ChiaveDDT, magaRice) = False Then Throw New Exception("Er_SettaNumeroDDT")

            TrnAzienda.Commit()
            CnAzienda.Close()

            Return True
        Catch ex As Exception
            If TrnAzienda IsNot Nothing Then
                TrnAzienda.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If CnAzienda.State <> ConnectionState.Closed Then CnAzienda.Close()
        End Try
    End Function
    Public Function SettaNumeroDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal ChiaveDDT As Integer, ByVal magaRice As String) As Boolean
        Try
            Dim DDT As String = ""
            ' CHIAVEDDT holds a comma-separated list of delivery-note keys as text; a null column
            ' becomes "" through the concatenation below.
            Dim strSQL As String = "SELECT CHIAVEDDT FROM dt_resi_head WHERE CHIAVE=" & Chiave
            ' Unlike the other overloads, this one passes DBdataTran to the command constructor in
            ' every case, including when it is Nothing.
            Dim Cmd As New OdbcCommand(strSQL, DBdata, DBdataTran)
            DDT = Cmd.ExecuteScalar & ""
            ' The key is looked for among the entries of the stored list. When it is already present,
            ' nothing is written, MAGARICE keeps its old value, and the call still returns True.
            If Array.IndexOf(DDT.Split(","c), ChiaveDDT.ToString) < 0 Then
                ' An empty list or a single "0" is replaced by the new key, anything else gets it
                ' appended: "" or "0" with key 7 gives "7", "12" gives "12,7". A single entry that
                ' is not a number makes Integer.Parse throw, so the call returns False.
                If DDT = "" OrElse (DDT <> "" AndAlso Not DDT.Contains(",") AndAlso Integer.Parse(DDT) = 0) Then
                    ' Assigning the Integer to the String variable stores its decimal text.
                    DDT = ChiaveDDT
                Else
                    DDT = DDT & "," & ChiaveDDT
                End If
                strSQL = "UPDATE dt_resi_head SET"
                strSQL = strSQL & " PWDATA=CURRENT_TIMESTAMP,"
                strSQL = strSQL & " PWUTENTE=?,"
                strSQL = strSQL & " PWPROGRAMMA=?,"
                ' The rebuilt list is written into the text, and MAGARICE is updated alongside it
                ' only when a key was actually added.
                strSQL = strSQL & " CHIAVEDDT= '" & Utility.ValidateString(DDT, MatchType.Syntax) & "',"

                strSQL = strSQL & " MAGARICE=?"
                strSQL = strSQL & " WHERE CHIAVE=" & Chiave
                Cmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
                Cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                Cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
                Cmd.Parameters.AddWithValue("@MAGARICE", magaRice & "")
                ' Exactly one row must change, otherwise the method logs and returns False.
                If Cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_update_dt_resi_head")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function CancellaDDT(ByVal Chiave As Integer, ByVal ChiaveDDT As Integer) As Boolean

        Dim CnAzienda As New OdbcConnection
        Dim TrnAzienda As OdbcTransaction = Nothing

        Dim CnAziendaRead As New OdbcConnection
        ' Three connections are used: CnAzienda with a transaction for the writes, CnAziendaRead
        ' on the same database without a transaction, and CnArchivio with its own transaction; all
        ' three go to the overload.
        Dim CnArchivio As New OdbcConnection
        Dim TrnArchivio As OdbcTransaction = Nothing
        Try
            CnAzienda.ConnectionString = Login.DBAziendaString
            CnAzienda.Open()
            TrnAzienda = CnAzienda.BeginTransaction

            CnAziendaRead.ConnectionString = Login.DBAziendaString
            CnAziendaRead.Open()

            CnArchivio.ConnectionString = Login.DBArchivioString
            CnArchivio.Open()
            TrnArchivio = CnArchivio.BeginTransaction

            If CancellaDDT(CnAziendaRead, CnAzienda, TrnAzienda, CnArchivio, TrnArchivio, Chiave, ChiaveDDT) = False Then Throw New Exception("Er_SettaNumeroDDT")

            ' The archive transaction is committed before the company one, and each connection is
            ' closed after its commit; the Finally closes whatever is still open.
            TrnArchivio.Commit()
            CnArchivio.Close()

            TrnAzienda.Commit()
            CnAzienda.Close()
            CnAziendaRead.Close()

            Return True
        Catch ex As Exception
            If TrnAzienda IsNot Nothing Then
                TrnAzienda.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If CnAzienda.State <> ConnectionState.Closed Then CnAzienda.Close()
            If CnAziendaRead.State <> ConnectionState.Closed Then CnAziendaRead.Close()
            If CnArchivio.State <> ConnectionState.Closed Then CnArchivio.Close()
        End Try
    End Function
    ''' <summary>
    ''' Cancella anche il DDT
    ''' </summary>
    Public Function CancellaDDT(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal Chiave As Integer, ByVal ChiaveDDT As Integer) As Boolean
        Try
            Dim strSQL As String = "UPDATE dt_resi_head SET"
            strSQL = strSQL & " PWDATA=CURRENT_TIMESTAMP,"
            strSQL = strSQL & " PWUTENTE=?,"
            strSQL = strSQL & " PWPROGRAMMA=?,"
            ' This removes the key from the list, e.g. "12,15" with key 15 becomes "12". Only an
            ' entry equal to the key is matched.
            Dim CmdLettura As New OdbcCommand("SELECT CHIAVEDDT FROM dt_resi_head WHERE CHIAVE=?", DBdata, DBdataTran)
            CmdLettura.Parameters.AddWithValue("@CHIAVE", Chiave)
            ' ExecuteScalar is concatenated with "" so a null column yields "", which splits into
            ' a single empty entry and can never match a key.
            Dim Elenco As New Collections.Generic.List(Of String)(CStr(CmdLettura.ExecuteScalar & "").Split(","c))
            ' If the key is not in the list, the call fails here, before the delivery note itself
            ' is deleted.
            If Elenco.Remove(ChiaveDDT.ToString) = False Then Throw New Exception()
            ' The remaining entries are rejoined with commas and passed as a parameter; "15" with
            ' key 15 leaves "", which is what gets stored.
            strSQL = strSQL & " CHIAVEDDT=? "
            strSQL = strSQL & " WHERE CHIAVE=" & Chiave
            Dim Cmd As New OdbcCommand(strSQL, DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            Cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Cmd.Parameters.AddWithValue("@CHIAVEDDT", String.Join(",", Elenco.ToArray))
            ' Exactly one header row must change before the delivery note is touched.
            If Cmd.ExecuteNonQuery <> 1 Then Throw New Exception()

            ' The delivery note is deleted only after its key has left the header's list, using
            ' the read connection and both transactions; its last argument is False.
            Dim f As New FunzioniDDTVendita(Login)
            If f.EliminaDDTVendita(dbDataRead, DBdata, DBdataTran, DBArchivio, DBArchivioTran, ChiaveDDT, False) = False Then Throw New Exception("er_eliminaDDTVendita_ChiaveDDT_" & ChiaveDDT)

            ' Both transactions are still open; committing them is left to the caller.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
