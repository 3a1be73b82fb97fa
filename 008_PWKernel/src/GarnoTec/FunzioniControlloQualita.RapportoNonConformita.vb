' Reads, inserts, updates, sets the outcome of, and deletes non-conformity report rows in the
' dt_lotti_rapnc table of the company database. Most operations come in pairs. The outer overload
' opens its own connection from Login.DBAziendaString, begins a transaction and calls the inner
' overload, which takes a caller-supplied connection and transaction and does the SQL work. Inner
' overloads log failures with Utility.LogRecord and return -1, False or Nothing instead of
' throwing. The outer overloads turn those results into exceptions so that one catch block rolls
' back, logs and reports failure. Deletion also opens a second connection to the archive database
' to remove attachments.
Imports PWKernel
Imports System.Data.Odbc
Imports System.Data.SqlTypes
Imports System.IO

Namespace Global.PWKernel
Partial Public Class FunzioniControlloQualita

#Region "RapportiNonConformita"
    ''' <summary>
    ''' Convenience overload for reads outside any transaction: it passes Nothing as the transaction
    ''' so the three-argument overload builds a plain command. It returns Nothing when the report is
    ''' not found or the read fails.
    ''' </summary>
    Public Function RecuperaRapporto(ByRef DBdata As OdbcConnection, ByVal ChiaveRapporto As Integer) As RapportoNonConformita
        Try
            Return RecuperaRapporto(DBdata, Nothing, ChiaveRapporto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads the report whose CHIAVE equals ChiaveRapporto, optionally inside the caller's
    ''' transaction so it can see rows that the same transaction has written but not yet committed.
    ''' It returns Nothing when no row matches or when any exception occurs, and the exception is
    ''' logged rather than rethrown.
    ''' </summary>
    Public Function RecuperaRapporto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRapporto As Integer) As RapportoNonConformita
        Try
            Dim sSQL As String = "SELECT * FROM dt_lotti_rapnc WHERE CHIAVE=" & ChiaveRapporto
            Dim oCmd As OdbcCommand = Nothing
            ' The command is enlisted in DBdataTran only when one is supplied; a Nothing
            ' transaction means the query runs directly on the open connection.
            If DBdataTran Is Nothing Then
                oCmd = New OdbcCommand(sSQL, DBdata)
            Else
                oCmd = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            Dim oDA As OdbcDataAdapter = New OdbcDataAdapter(oCmd)
            Dim oDt As DataTable = New DataTable


            ' Fill runs the SELECT on the already-open connection and copies every returned row
            ' into the in-memory table before any mapping happens.
            oDA.Fill(oDt)
            Dim oEnum As System.Collections.IEnumerator = oDt.Rows.GetEnumerator()
            Dim ret As RapportoNonConformita = Nothing
            ' Each row is passed to RiempiStrutturaRapportoNonConformita through the enumerator
            ' positioned on it, and every pass overwrites ret. If several rows matched, only the
            ' last one would be returned; if none matched, ret stays Nothing.
            While (oEnum.MoveNext())
                ret = RiempiStrutturaRapportoNonConformita(oEnum)
            End While
            Return ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Self-contained insert: owns its connection and transaction, commits only if the inner
    ''' overload produced a positive key, and returns that key. On any failure it rolls back, logs,
    ''' and returns -1.
    ''' </summary>
    Public Function InserisciRapportoNonConformita(ByVal ChiaveTestataLotto As Integer, ByVal ChiaveTicket As Integer, ByVal ChiaveControllo As Integer, ByVal ChiaveDdt As Integer, ByVal ChiaveRigaDdt As Integer, ByVal NumeroRapporto As String, ByVal DataRapporto As Integer, ByVal TipoRapporto As TipoRapporto,
                                                   ByVal Elemento As String, ByVal Quantita As Decimal, ByVal QuantitaControllata As Decimal, ByVal QuantitaDifettosa As Decimal, ByVal QuantitaRespinta As Decimal, ByVal Prodotto As String, ByVal DifettositaRil As String, ByVal CopiaConoscenza As String,
                                                   ByVal MessaggioForn As String, ByVal MagazzinoDest As String, ByVal CausaleMagazzino As String, ByVal AzioneControllo As String, ByVal CodiceOpeRecupero As String, ByVal CodiceOpePagamento As String, ByVal QuantitaRimborso As Decimal, ByVal OreRecupero As Decimal, ByVal TimbroAddebito As Boolean,
                                                   ByVal Provvedimenti As String, ByVal Responsabile As String, ByVal DataResponsabile As Integer, ByVal Collaudatore As String, ByVal DataCollaudo As Integer, ByVal Laboratorio As String, ByVal LivelloAnalisi As String, ByVal Aql As Decimal) As Integer
        Dim Ris As Integer
        Dim CnOspite As New OdbcConnection()
        Dim Transazione As OdbcTransaction = Nothing
        Try
            ' Login.DBAziendaString supplies the company database; the transaction begun on the
            ' next lines wraps both the key lookup and the INSERT done by the inner overload.
            CnOspite.ConnectionString = Login.DBAziendaString
            CnOspite.Open()
            Transazione = CnOspite.BeginTransaction()

            ' The inner overload reports failure by returning -1 rather than throwing, so the
            ' check below is what turns a failed insert into a rollback here.
            Dim ChiaveRapporto As Integer = InserisciRapportoNonConformita(CnOspite, Transazione, ChiaveTestataLotto, ChiaveTicket, ChiaveControllo, ChiaveDdt, ChiaveRigaDdt, NumeroRapporto, DataRapporto, TipoRapporto, Elemento, Quantita,
                                                                           QuantitaControllata, QuantitaDifettosa, QuantitaRespinta, Prodotto, DifettositaRil, CopiaConoscenza, MessaggioForn, MagazzinoDest, CausaleMagazzino,
                                                                           AzioneControllo, CodiceOpeRecupero, CodiceOpePagamento, QuantitaRimborso, OreRecupero, TimbroAddebito, Provvedimenti, Responsabile, DataResponsabile,
                                                                           Collaudatore, DataCollaudo, Laboratorio, LivelloAnalisi, Aql)

            ' Any key of zero or less is treated as failure. Throwing routes control into the
            ' Catch block, which rolls the transaction back and sets Ris to -1.
            If ChiaveRapporto <= 0 Then
                Throw New Exception("er_Ins_RapNC")
            End If

            ' The connection is closed right after commit. The Finally block checks State, so it
            ' closes only connections that are still open, such as after an exception.
            Transazione.Commit()
            CnOspite.Close()

            Return ChiaveRapporto
        Catch ex As Exception
            ' Transazione is Nothing when Open or BeginTransaction itself threw, and in that case
            ' there is nothing to roll back.
            If Transazione IsNot Nothing Then
                Transazione.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            ' -1 is the failure value that callers must test for; a successful call always returns
            ' from inside the Try with the new key.
            Ris = -1
        Finally
            ' Finally runs on both paths, including after the Return inside the Try, so the
            ' connection is never left open whether or not the commit happened.
            If CnOspite.State <> ConnectionState.Closed Then
                CnOspite.Close()
            End If
        End Try
        Return Ris
    End Function
    ''' <summary>
    ''' Inserts one report using the caller's connection and transaction and returns the key it
    ''' assigned, or -1 after logging if anything fails. The caller owns commit and rollback; this
    ''' method never ends the transaction.
    ''' </summary>
    Public Function InserisciRapportoNonConformita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTestataLotto As Integer, ByVal ChiaveTicket As Integer, ByVal ChiaveControllo As Integer, ByVal ChiaveDdt As Integer, ByVal ChiaveRigaDdt As Integer, ByVal NumeroRapporto As String, ByVal DataRapporto As Integer, ByVal TipoRapporto As TipoRapporto,
                                                   ByVal Elemento As String, ByVal Quantita As Decimal, ByVal QuantitaControllata As Decimal, ByVal QuantitaDifettosa As Decimal, ByVal QuantitaRespinta As Decimal, ByVal Prodotto As String, ByVal DifettositaRil As String, ByVal CopiaConoscenza As String,
                                                   ByVal MessaggioForn As String, ByVal MagazzinoDest As String, ByVal CausaleMagazzino As String, ByVal AzioneControllo As String, ByVal CodiceOpeRecupero As String, ByVal CodiceOpePagamento As String, ByVal QuantitaRimborso As Decimal,
                                                   ByVal OreRecupero As Decimal, ByVal TimbroAddebito As Boolean, ByVal Provvedimenti As String, ByVal Responsabile As String, ByVal DataResponsabile As Integer, ByVal Collaudatore As String, ByVal Datacollaudo As Integer, ByVal Laboratorio As String,
                                                   ByVal LivelloAnalisi As String, ByVal Aql As Decimal) As Integer
        Try
            ' New keys are the current maximum CHIAVE plus one. For example, if the highest
            ' existing key is 41, the new row gets 42. On an empty table MAX returns NULL, the
            ' text stays empty, and the key stays 1.
            Dim MaxChiave As Integer = 1
            Dim sSQL As String = "SELECT MAX(CHIAVE) FROM dt_lotti_rapnc"
            Dim oCmd As New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' Concatenating the scalar with an empty string turns a NULL (DBNull) result into ""
            ' instead of throwing. The empty-string test below relies on this conversion.
            Dim ChiavePiuAlta As String = oCmd.ExecuteScalar & ""

            ' Integer.Parse throws if the maximum is not an integer. That exception lands in the
            ' Catch block and the method returns -1.
            If ChiavePiuAlta <> "" Then
                MaxChiave = Integer.Parse(ChiavePiuAlta) + 1
            End If

            ' The column list and the VALUES list below must stay in the same order and have the
            ' same count. Adding a column means adding its value at the matching position.
            sSQL = "INSERT INTO dt_lotti_rapnc (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            sSQL += "CHIAVE,CHIAVETESTATALOTTO,CHIAVETICKET,CHIAVECONTROLLO,CHIAVEDDT,CHIAVERIGADDT,NUMERORAPPORTO,DATARAPPORTO,TIPO,ELEMENTO,QUANTITA,"
            sSQL += "QUANTITACONTROLLATA,QUANTITADIFETTOSA,QUANTITARESPINTA,PRODOTTO,DIFETTOSITARILEVATE,COPIACONOSCENZA,MESSAGGIOFORNITORE,MAGAZZINODESTMERCE,CAUSALEMAGAZZINO,"
            sSQL += "AZIONECONTROLLO,CODICEOPERECUPERO,CODICEPAGARECUPERO,QUANTITARIMBORSO,ORERECUPERO,TIMBROADDEBITO,PROVVEDIMENTI,RESPONSABILE,DATARESPONSABILE,COLLAUDATORE,DATACOLLAUDO,"
            sSQL += "LABORATORIO,LIVELLOANALISI,AQL,STAMPATO,INVIATO,ESITO,DATAESITO,UTENTEESITO,VERIFICARISULTATI)"

            ' Audit and lock columns are filled from the session rather than from parameters:
            ' INUSE starts at 0, USERINUSE, PRGINUSE and STATO start empty, PWDATA is the server
            ' timestamp, and user, program and company come from Login.
            sSQL += " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
            sSQL += MaxChiave & ","
            sSQL += ChiaveTestataLotto & ","
            sSQL += ChiaveTicket & ","
            sSQL += ChiaveControllo & ","
            sSQL += ChiaveDdt & ","
            sSQL += ChiaveRigaDdt & ","
            ' Every free-text value is appended to "" so that Nothing becomes an empty string. It
            ' is then passed through Utility.ValidateString with the same match type as all other
            ' text columns, and finally wrapped in single quotes.
            sSQL += "'" & Utility.ValidateString(NumeroRapporto & "", CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            ' Dates travel as plain integers and are written unquoted, just as the key columns
            ' above them are.
            sSQL += DataRapporto & ","
            ' Concatenating the TipoRapporto enum writes its numeric value, not its name, into the
            ' TIPO column.
            sSQL += TipoRapporto & ","
            sSQL += "'" & Utility.ValidateString(Elemento & "", CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            ' Each decimal is rounded to six places, and any comma is replaced with a dot so that
            ' the literal parses under a culture that uses a decimal comma. For example,
            ' 12.3456789 becomes 12.345679, which an Italian culture prints as "12,345679" and the
            ' replacement turns into "12.345679".
            sSQL += Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            sSQL += Math.Round(QuantitaControllata, 6).ToString.Replace(",", ".") & ","
            sSQL += Math.Round(QuantitaDifettosa, 6).ToString.Replace(",", ".") & ","
            sSQL += Math.Round(QuantitaRespinta, 6).ToString.Replace(",", ".") & ","
            sSQL += "'" & Utility.ValidateString(Prodotto & "", CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            sSQL += "'" & Utility.ValidateString(DifettositaRil & "", CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            sSQL += "'" & Utility.ValidateString(CopiaConoscenza & "", CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            sSQL += "'" & Utility.ValidateString(MessaggioForn & "", CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            sSQL += "'" & Utility.ValidateString(MagazzinoDest & "", CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            sSQL += "'" & Utility.ValidateString(CausaleMagazzino & "", CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            sSQL += "'" & Utility.ValidateString(AzioneControllo & "", CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            sSQL += "'" & Utility.ValidateString(CodiceOpeRecupero & "", CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            sSQL += "'" & Utility.ValidateString(CodiceOpePagamento & "", CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            sSQL += Math.Round(QuantitaRimborso, 6).ToString.Replace(",", ".") & ","
            sSQL += Math.Round(OreRecupero, 6).ToString.Replace(",", ".") & ","
            ' Utility.Convert_BooleanToInt turns the Boolean into an integer literal for
            ' TIMBROADDEBITO.
            sSQL += Utility.Convert_BooleanToInt(TimbroAddebito) & ","
            sSQL += "'" & Utility.ValidateString(Provvedimenti & "", CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            sSQL += "'" & Utility.ValidateString(Responsabile & "", CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            sSQL += DataResponsabile & ","
            sSQL += "'" & Utility.ValidateString(Collaudatore & "", CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            sSQL += Datacollaudo & ","
            sSQL += "'" & Utility.ValidateString(Laboratorio & "", CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            sSQL += "'" & Utility.ValidateString(LivelloAnalisi & "", CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            sSQL += Math.Round(Aql, 6).ToString.Replace(",", ".") & ","
            ' A new report always starts with fixed status values: STAMPATO 'false', INVIATO 'N',
            ' ESITO 0, DATAESITO today, UTENTEESITO the current user, and VERIFICARISULTATI empty.
            ' SettaEsitoRapportoNonConformita later overwrites the last four of these.
            sSQL += "'false',"
            sSQL += "'N',"
            sSQL += "0,"
            ' Today's date is written as an eight-digit yyyyMMdd integer, matching the integer
            ' form used for the other date columns.
            sSQL += DateTime.Now.ToString("yyyyMMdd") & ","
            sSQL += "'" & Login.Utente & "',"
            sSQL += "'')"
            ' The INSERT runs on the same connection and transaction as the MAX lookup, so it
            ' reuses the key computed above.
            oCmd = New OdbcCommand(sSQL, DBdata, DBdataTran)
            Dim NumRec As Integer = oCmd.ExecuteNonQuery()
            ' Exactly one inserted row counts as success; any other count throws and yields -1.
            If NumRec <> 1 Then
                Throw New Exception("er_ins_dt_lotti_rapnc")
            End If
            ' The key is returned so the outer overload can test it, and so that callers can
            ' attach comments or attachments to the new report.
            Return MaxChiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Self-contained update: opens its own company-database connection and transaction and
    ''' delegates to the inner overload. It commits only when that returns True, and rolls back and
    ''' returns False otherwise.
    ''' </summary>
    Public Function ModificaRapportoNonConformita(ByVal ChiaveRapporto As Integer, ByVal ChiaveTestataLotto As Integer, ByVal ChiaveTicket As Integer, ByVal ChiaveControllo As Integer, ByVal ChiaveDdt As Integer, ByVal ChiaveRigaDdt As Integer, ByVal NumeroRapporto As String, ByVal DataRapporto As Integer, ByVal TipoRapporto As TipoRapporto,
                                                  ByVal Elemento As String, ByVal Quantita As Decimal, ByVal QuantitaControllata As Decimal, ByVal QuantitaDifettosa As Decimal, ByVal QuantitaRespinta As Decimal, ByVal Prodotto As String, ByVal DifettositaRil As String, ByVal CopiaConoscenza As String,
                                                  ByVal MessaggioForn As String, ByVal MagazzinoDest As String, ByVal CausaleMagazzino As String, ByVal AzioneControllo As String, ByVal CodiceOpeRecupero As String, ByVal CodiceOpePagamento As String, ByVal QuantitaRimborso As Decimal, ByVal OreRecupero As Decimal, ByVal TimbroAddebito As Boolean,
                                                  ByVal Provvedimenti As String, ByVal Responsabile As String, ByVal DataResponsabile As Integer, ByVal Collaudatore As String, ByVal DataCollaudo As Integer, ByVal Laboratorio As String, ByVal LivelloAnalisi As String, ByVal Aql As Decimal) As Boolean
        Dim CnOspite As New OdbcConnection()
        Dim Transazione As OdbcTransaction = Nothing
        Try
            CnOspite.ConnectionString = Login.DBAziendaString
            CnOspite.Open()
            Transazione = CnOspite.BeginTransaction()

            ' The inner overload signals failure with False, and the exception thrown below routes
            ' control to the rollback in the Catch block.
            If Not ModificaRapportoNonConformita(CnOspite, Transazione, ChiaveRapporto, ChiaveTestataLotto, ChiaveTicket, ChiaveControllo, ChiaveDdt, ChiaveRigaDdt, NumeroRapporto, DataRapporto, TipoRapporto, Elemento, Quantita,
                                                 QuantitaControllata, QuantitaDifettosa, QuantitaRespinta, Prodotto, DifettositaRil, CopiaConoscenza, MessaggioForn, MagazzinoDest, CausaleMagazzino,
                                                 AzioneControllo, CodiceOpeRecupero, CodiceOpePagamento, QuantitaRimborso, OreRecupero, TimbroAddebito, Provvedimenti, Responsabile, DataResponsabile,
                                                 Collaudatore, DataCollaudo, Laboratorio, LivelloAnalisi, Aql) Then
                Throw New Exception("ER_ModificaRapportoNonConformita")
            End If

            Transazione.Commit()
            CnOspite.Close()

            Return True
        Catch ex As Exception
            If Transazione IsNot Nothing Then
                Transazione.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If CnOspite.State <> ConnectionState.Closed Then
                CnOspite.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Overwrites every editable column of the report ChiaveRapporto inside the caller's
    ''' transaction and returns True only if exactly one row changed. STAMPATO, INVIATO and the
    ''' outcome columns are left untouched.
    ''' </summary>
    Public Function ModificaRapportoNonConformita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRapporto As Integer, ByVal ChiaveTestataLotto As Integer, ByVal ChiaveTicket As Integer, ByVal ChiaveControllo As Integer, ByVal ChiaveDdt As Integer, ByVal ChiaveRigaDdt As Integer, ByVal NumeroRapporto As String, ByVal DataRapporto As Integer, ByVal TipoRapporto As TipoRapporto,
                                                  ByVal Elemento As String, ByVal Quantita As Decimal, ByVal QuantitaControllata As Decimal, ByVal QuantitaDifettosa As Decimal, ByVal QuantitaRespinta As Decimal, ByVal Prodotto As String, ByVal DifettositaRil As String, ByVal CopiaConoscenza As String,
                                                  ByVal MessaggioForn As String, ByVal MagazzinoDest As String, ByVal CausaleMagazzino As String, ByVal AzioneControllo As String, ByVal CodiceOpeRecupero As String, ByVal CodiceOpePagamento As String, ByVal QuantitaRimborso As Decimal, ByVal OreRecupero As Decimal, ByVal TimbroAddebito As Boolean,
                                                  ByVal Provvedimenti As String, ByVal Responsabile As String, ByVal DataResponsabile As Integer, ByVal Collaudatore As String, ByVal DataCollaudo As Integer, ByVal Laboratorio As String, ByVal LivelloAnalisi As String, ByVal Aql As Decimal) As Boolean

        Try
            ' The existing report is read first, in the same transaction, to confirm it exists. If
            ' it is missing, Rapporto is Nothing, reading Chiave throws, and the Catch block
            ' returns False.
            Dim Rapporto As RapportoNonConformita = RecuperaRapporto(DBdata, DBdataTran, ChiaveRapporto)
            ' A loaded report whose key is zero or less is also treated as not found.
            If Rapporto.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRapNc")
            End If

            ' Field formatting mirrors the INSERT: text is cleaned and quoted, decimals are
            ' rounded to six places with a dot separator, and dates and the enum are written as
            ' integers.
            Dim sSQL As String = "UPDATE dt_lotti_rapnc SET"

            ' The audit columns are refreshed on every edit, recording the server time, the
            ' current user and the current program.
            sSQL += " PWDATA=CURRENT_TIMESTAMP,"
            sSQL += " PWUTENTE='" & Login.Utente & "',"
            sSQL += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            sSQL += " CHIAVETESTATALOTTO=" & ChiaveTestataLotto & ","
            sSQL += " CHIAVETICKET=" & ChiaveTicket & ","
            sSQL += " CHIAVECONTROLLO=" & ChiaveControllo & ","
            sSQL += " CHIAVEDDT=" & ChiaveDdt & ","
            sSQL += " CHIAVERIGADDT=" & ChiaveRigaDdt & ","
            sSQL += " NUMERORAPPORTO='" & Utility.ValidateString(NumeroRapporto & "", CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            sSQL += " DATARAPPORTO=" & DataRapporto & ","
            sSQL += " TIPO=" & TipoRapporto & ","
            sSQL += " ELEMENTO='" & Utility.ValidateString(Elemento & "", CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            sSQL += " QUANTITA=" & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            sSQL += " QUANTITACONTROLLATA=" & Math.Round(QuantitaControllata, 6).ToString.Replace(",", ".") & ","
            sSQL += " QUANTITADIFETTOSA=" & Math.Round(QuantitaDifettosa, 6).ToString.Replace(",", ".") & ","
            sSQL += " QUANTITARESPINTA=" & Math.Round(QuantitaRespinta, 6).ToString.Replace(",", ".") & ","
            sSQL += " PRODOTTO='" & Utility.ValidateString(Prodotto & "", CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            sSQL += " DIFETTOSITARILEVATE='" & Utility.ValidateString(DifettositaRil & "", CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            sSQL += " COPIACONOSCENZA='" & Utility.ValidateString(CopiaConoscenza & "", CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            sSQL += " MESSAGGIOFORNITORE='" & Utility.ValidateString(MessaggioForn & "", CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            sSQL += " MAGAZZINODESTMERCE='" & Utility.ValidateString(MagazzinoDest & "", CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            sSQL += " CAUSALEMAGAZZINO='" & Utility.ValidateString(CausaleMagazzino & "", CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            sSQL += " AZIONECONTROLLO='" & Utility.ValidateString(AzioneControllo & "", CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            sSQL += " CODICEOPERECUPERO='" & Utility.ValidateString(CodiceOpeRecupero & "", CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            sSQL += " CODICEPAGARECUPERO='" & Utility.ValidateString(CodiceOpePagamento & "", CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            sSQL += " QUANTITARIMBORSO=" & Math.Round(QuantitaRimborso, 6).ToString.Replace(",", ".") & ","
            sSQL += " ORERECUPERO=" & Math.Round(OreRecupero, 6).ToString.Replace(",", ".") & ","
            sSQL += " TIMBROADDEBITO=" & Utility.Convert_BooleanToInt(TimbroAddebito) & ","
            sSQL += " PROVVEDIMENTI='" & Utility.ValidateString(Provvedimenti & "", CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            sSQL += " RESPONSABILE='" & Utility.ValidateString(Responsabile & "", CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            sSQL += " DATARESPONSABILE=" & DataResponsabile & ","
            sSQL += " COLLAUDATORE='" & Utility.ValidateString(Collaudatore & "", CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            sSQL += " DATACOLLAUDO=" & DataCollaudo & ","
            sSQL += " LABORATORIO='" & Utility.ValidateString(Laboratorio & "", CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            sSQL += " LIVELLOANALISI='" & Utility.ValidateString(LivelloAnalisi & "", CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            ' AQL is the last assignment, so it carries no trailing comma before the WHERE clause.
            sSQL += " AQL=" & Math.Round(Aql, 6).ToString.Replace(",", ".")
            ' The update is keyed only by CHIAVE.
            sSQL += " WHERE CHIAVE = " & ChiaveRapporto
            Dim oCmd As New OdbcCommand(sSQL, DBdata, DBdataTran)
            Dim NumRec As Integer = oCmd.ExecuteNonQuery()
            ' If zero rows or more than one row is affected, the method fails, and the outer
            ' overload then rolls back the whole edit.
            If NumRec <> 1 Then
                Throw New Exception("er_ModificaRapNC")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Self-contained version of the outcome update: opens its own connection and transaction,
    ''' commits on success, and returns False after rollback and logging on any failure.
    ''' </summary>
    Public Function SettaEsitoRapportoNonConformita(ByVal ChiaveOfferta As Integer, ByVal Esito As EsitoRapporto, ByVal DataEsito As Integer, ByVal UtenteEsito As String, ByVal VerificaRisultati As String) As Boolean
        Dim CnOspite As New OdbcConnection()
        Dim Transazione As OdbcTransaction = Nothing

        Try
            CnOspite.ConnectionString = Login.DBAziendaString
            CnOspite.Open()
            Transazione = CnOspite.BeginTransaction()

            ' ChiaveOfferta is passed straight through and is used by the inner overload as the
            ' report's CHIAVE.
            If Not SettaEsitoRapportoNonConformita(CnOspite, Transazione, ChiaveOfferta, Esito, DataEsito, UtenteEsito, VerificaRisultati) Then
                Throw New Exception("er_SettaEsitoRapportoNonConformita")
            End If

            Transazione.Commit()
            CnOspite.Close()

            Return True
        Catch ex As Exception
            If Transazione IsNot Nothing Then
                Transazione.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If CnOspite.State <> ConnectionState.Closed Then
                CnOspite.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Records the outcome of report ChiaveOfferta inside the caller's transaction: the outcome
    ''' code, its date, who set it, and the verification notes. It returns True only when exactly
    ''' one row is updated.
    ''' </summary>
    Public Function SettaEsitoRapportoNonConformita(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveOfferta As Integer, ByVal Esito As EsitoRapporto, ByVal DataEsito As Integer, ByVal UtenteEsito As String, ByVal VerificaRisultati As String) As Boolean
        Try
            Dim sSQL As String = "UPDATE dt_lotti_rapnc SET"
            sSQL += " PWDATA=CURRENT_TIMESTAMP,"
            sSQL += " PWUTENTE='" & Login.Utente & "',"
            sSQL += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' Esito is written as the numeric value of the EsitoRapporto enum, and DataEsito as an
            ' integer date.
            sSQL += " ESITO=" & Esito & ","
            sSQL += " DATAESITO=" & DataEsito & ","
            ' The two text values use ODBC positional placeholders. ODBC binds ? markers by
            ' position, not by parameter name, so the AddWithValue calls below must stay in the
            ' same order as these markers.
            sSQL += " UTENTEESITO=?,"
            sSQL += " VERIFICARISULTATI=?"
            sSQL += " WHERE CHIAVE=" & ChiaveOfferta
            Dim oCmd As New OdbcCommand(sSQL, DBData, DBDataTran)
            ' Appending "" turns a Nothing argument into an empty string, so the parameter is
            ' never bound as null.
            oCmd.Parameters.AddWithValue("UTENTEESITO", UtenteEsito & "")
            oCmd.Parameters.AddWithValue("VERIFICARISULTATI", VerificaRisultati & "")
            ' The row count is checked as in the other updates, and the failure message carries
            ' the key so the log shows which report failed.
            Dim NumRec As Integer = oCmd.ExecuteNonQuery
            If NumRec <> 1 Then
                Throw New Exception("er_SettaEsitoRapportoNonConformita_" & ChiaveOfferta)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Self-contained delete: opens a company-database transaction, delegates to the inner
    ''' overload, and commits only when it succeeds. Here the failure is logged before the rollback,
    ''' the reverse of the other wrappers' order.
    ''' </summary>
    Public Function EliminaRapportoNC(ByVal Chiave As Integer) As Boolean
        Dim Connessione As New Odbc.OdbcConnection()
        Dim Transazione As OdbcTransaction = Nothing
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            Transazione = Connessione.BeginTransaction()

            ' The inner overload deletes comments, attachments and the report row. Its
            ' archive-side changes are committed by itself, while this method commits the
            ' company-side transaction.
            If Not EliminaRapportoNC(Connessione, Transazione, Chiave) Then
                Throw New Exception("Er_DeleteRApportoNC_" & Chiave)
            End If

            Transazione.Commit()
            Connessione.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Transazione IsNot Nothing Then
                Transazione.Rollback()
            End If
            Return False
        Finally
            If Connessione.State <> ConnectionState.Closed Then
                Connessione.Close()
            End If
        End Try


    End Function
    ''' <summary>
    ''' Deletes a report together with its comments and attachments. The order is comments first,
    ''' then attachments, then the report row. Company-database work uses the caller's transaction;
    ''' archive-database work uses a private transaction that this method commits after the report
    ''' row is removed, or rolls back if any step fails.
    ''' </summary>
    Public Function EliminaRapportoNC(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef Chiave As Integer) As Boolean
        Dim ConnAllegatiRapportoNC As New OdbcConnection
        Dim TransazioneAllegatiRapportoNC As OdbcTransaction = Nothing
        Try
            ' The archive database, reached through Login.DBArchivioString, is a separate
            ' connection. EliminaAllegatoRapportoNC receives both connection/transaction pairs so
            ' it can remove data from both databases.
            ConnAllegatiRapportoNC.ConnectionString = Login.DBArchivioString
            ConnAllegatiRapportoNC.Open()
            TransazioneAllegatiRapportoNC = ConnAllegatiRapportoNC.BeginTransaction()

            'ELIMINO L'EVENTUALE COMMENTO ASSOCIATO
            Dim ListaCommenti As ArrayList = RecuperaCommentiRapportoNC(DBdata, DBdataTran, Chiave, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            ' Each comment is deleted by its chiave member, read late-bound from the Object. The
            ' first failure stops the loop and throws, leaving the caller to roll back the company
            ' transaction.
            For Each Commento As Object In ListaCommenti
                If Not EliminaCommentoRapportoNC(DBdata, DBdataTran, Commento.chiave) Then
                    Throw New Exception("ER_EliminaCommentoRapportoNC_" & Chiave)
                End If
            Next

            'ELIMINO L'EVENTUALE ALLEGATO ASSOCIATO
            Dim ListaAllegati = RecuperaAllegatiRapportoNC(DBdata, DBdataTran, Chiave, Nothing)
            ' Passing Nothing as the last argument of RecuperaAllegatiRapportoNC lists every
            ' attachment of the report; each one is deleted across both databases.
            For Each Allegato In ListaAllegati
                If Not EliminaAllegatoRapportoNC(DBdata, DBdataTran, ConnAllegatiRapportoNC, TransazioneAllegatiRapportoNC, Allegato.Chiave) Then
                    Throw New Exception("er_EliminaAllegatoAssociato")
                End If
            Next

            'ELIMINO IL RECORD
            Dim Campi As New Specialized.StringCollection
            ' The StringCollection holds the WHERE conditions for Utility.DeleteRecord. Here the
            ' only condition is the report key.
            Campi.Add("CHIAVE=" & Chiave)
            ' Deleting anything other than exactly one row counts as failure and rolls back the
            ' archive transaction.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_lotti_rapnc", Campi, True) <> 1 Then
                Throw New Exception("ErrDelete")
            End If

            ' The archive commit happens only after comments, attachments and the report row have
            ' all been removed successfully.
            TransazioneAllegatiRapportoNC.Commit()
            ConnAllegatiRapportoNC.Close()
            Return True
        Catch ex As Exception
            ' On failure only the archive transaction is rolled back here. The company transaction
            ' belongs to the caller, which must roll it back.
            If TransazioneAllegatiRapportoNC IsNot Nothing Then
                TransazioneAllegatiRapportoNC.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If ConnAllegatiRapportoNC.State <> ConnectionState.Closed Then
                ConnAllegatiRapportoNC.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Opens a company-database connection without a transaction and delegates the uniqueness check
    ''' of NumeroRapporto, together with ChiaveRapporto, to the connection-based overload.
    ''' </summary>
    Public Function ControllaNumeroRapportoNCUnivoco(ByVal NumeroRapporto As String, ByVal ChiaveRapporto As Integer) As Boolean
        Dim DBdata As New OdbcConnection()
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim UnivocoNumeroRapporto As Boolean = ControllaNumeroRapportoNCUnivoco(DBdata, NumeroRapporto, ChiaveRapporto)
            DBdata.Close()
            Return UnivocoNumeroRapporto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Any exception, including a failure to connect, makes this method return False.
            ' Callers therefore cannot tell "not unique" apart from "check failed".
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
#End Region

End Class
End Namespace
