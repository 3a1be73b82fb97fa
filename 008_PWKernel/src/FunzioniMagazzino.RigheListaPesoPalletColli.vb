' Reads and updates movement-list rows (dt_maga_list_rows) and their pickings (dt_maga_list_prel)
' through ODBC, scoped to the company in Login.Azienda. Most operations come as two or three
' overloads. A public entry point opens its own connection from Login.DBAziendaString, sometimes
' inside a transaction, and delegates to an overload that takes an open connection and
' transaction, so several steps can share one unit of work. The inner overloads catch every
' exception, log it through Utility.LogRecord and report failure as False, Nothing or -1; the
' wrappers turn a False into a rollback. Totals and pallet or parcel numbers count only pickings
' whose STATO is NULL or empty.
Imports System.Data.Odbc
Imports Ionic.Zip
Imports TelnoVan.TelnoVan
Imports TelnoVan.PWDataTransfer
Imports TelnoVan.PWDataTransferT
Imports System.Text.RegularExpressions

Partial Public Class FunzioniMagazzino

#Region "Gestione Righe Lista Movimentazione"
    ''' <summary>
    ''' Overwrites the origin references of one list row and stamps the audit columns. The row
    ''' matches only when its DITTA is empty or equals the current company. CHIAVEORIGINE and the
    ''' type code are inlined as integer literals, while string values go through parameters.
    ''' </summary>
    Public Function ModificaListaChiaviOrigineRigaLista(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal ChiaveOrigine As Integer, ByVal ListaChiaviRigheOrigine As String, ByVal TipoListaChiaviOrigine As TipoListaChiaviOrigine) As Boolean
        Try
            Dim record As String

            record = "UPDATE dt_maga_list_rows"
            record += " Set PWDATA=CURRENT_TIMESTAMP,"
            record += " PWUTENTE=?,"
            record += " PWPROGRAMMA=?,"
            record += " CHIAVEORIGINE=" & CStr(ChiaveOrigine) & ","
            record += " LISTACHIAVIRIGHEORIGINE=?,"
            record += " TIPOLISTACHIAVIORIGINE=" & CStr(CType(TipoListaChiaviOrigine, Integer))
            record += " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            record += " AND CHIAVE=" & CStr(Chiave)

            Dim DbCommand As New OdbcCommand(record, DBdata, DBdataTran)
            ' ODBC parameters are positional, so these AddWithValue calls must stay in the same
            ' order as the ? markers: user, program, key list, company. The names given here do
            ' not drive the binding.
            DbCommand.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            DbCommand.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            DbCommand.Parameters.AddWithValue("LISTACHIAVIRIGHEORIGINE", If(ListaChiaviRigheOrigine, ""))
            DbCommand.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            ' Any count other than exactly one updated row is treated as failure, so an unknown
            ' key or a row of another company returns False after logging.
            If DbCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaListaChiaviOrigineRigaLista_" & Chiave)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stand-alone entry point that runs the recalculation in its own transaction and commits only
    ''' when the inner overload reports success. On False it throws, so the Catch logs and rolls
    ''' back, and the Finally closes the connection on every path.
    ''' </summary>
    Public Function AggiornaQuantitaCompletataRigaListaMovimentazione(ByVal Chiave As Integer, ByVal AggiornaDataUltimoAggiornamentoLista As Boolean, ByVal DataAggiornamento As Date) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' The transaction begins only after Open succeeds. If Open throws, DBdataTran is still
            ' Nothing and the Catch skips the rollback.
            DBdataTran = DBdata.BeginTransaction

            If AggiornaQuantitaCompletataRigaListaMovimentazione(DBdata, DBdataTran, Chiave, AggiornaDataUltimoAggiornamentoLista, DataAggiornamento) = False Then
                Throw New Exception("er_AggiornaQuantitaCompletataRigaListaMovimentazione_" & Chiave)
            End If
            DBdataTran.Commit()

            DBdata.Close()
            Return True
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If

            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recomputes a row's completed quantity from its pickings and derives STATOLISTA from it. It
    ''' can also touch the parent list's update date in the same transaction. The row is loaded
    ''' first to confirm it exists (a key of zero or less means not found) and to read its ordered
    ''' Quantita and its ChiaveLista.
    ''' </summary>
    Public Function AggiornaQuantitaCompletataRigaListaMovimentazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal AggiornaDataUltimoAggiornamentoLista As Boolean, ByVal DataAggiornamento As Date) As Boolean
        Try
            Dim ObjRiga As RigaListaMovimentazione

            ObjRiga = RecuperaRigaListaMovimentazione(DBdata, DBdataTran, Chiave)

            If ObjRiga.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaListaMovimentazione_" & Chiave)
            End If

            Dim Record As String

            Dim QtaPrelevata As Decimal
            QtaPrelevata = 0

            ' This total counts only pickings of the row with an empty STATO, whatever their DITTA,
            ' like the weight total below.
            Record = "SELECT SUM(QUANTITA) FROM dt_maga_list_prel WHERE (STATO IS NULL OR STATO='') AND CHIAVERIGALISTA=" & Chiave
            Dim cmd As New OdbcCommand(Record, DBdata, DBdataTran)
            Dim x = cmd.ExecuteScalar
            ' SUM over no matching pickings yields NULL, which arrives as DBNull. QtaPrelevata
            ' then stays 0 and the row falls into the not-fulfilled branch below.
            If x IsNot DBNull.Value AndAlso x IsNot Nothing Then
                QtaPrelevata = Decimal.Parse(CStr(x))
            End If

            Record = "UPDATE dt_maga_list_rows"
            Record += " SET PWDATA=CURRENT_TIMESTAMP,"
            Record += " PWUTENTE=?,"
            Record += " PWPROGRAMMA=?,"
            ' With an ordered Quantita of 10, picking 10 or 12 gives Completato, picking 4 gives
            ' ParzialmenteCompletato and picking 0 gives NonEvaso. A row ordered with Quantita 0
            ' and nothing picked satisfies 0 >= 0 and is marked Completato.
            If QtaPrelevata >= ObjRiga.Quantita Then
                Record += " STATOLISTA=" & CStr(CInt(StatoListaMovimentazione.Completato)) & ","
            ElseIf QtaPrelevata > 0 Then
                Record += " STATOLISTA=" & CStr(CInt(StatoListaMovimentazione.ParzialmenteCompletato)) & ","
            Else
                Record += " STATOLISTA=" & CStr(CInt(StatoListaMovimentazione.NonEvaso)) & ","
            End If
            ' The quantity is inlined as a literal, so it is rounded to six decimals and any comma
            ' becomes a dot. This keeps the SQL decimal separator independent of the current
            ' culture: 3.1234567 under a comma-decimal culture prints as 3,123457 and is sent as
            ' 3.123457.
            Record += " QUANTITACOMPLETATA=" & Math.Round(QtaPrelevata, 6).ToString().Replace(",", ".")
            Record += " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            Record += " AND CHIAVE=" & CStr(Chiave)

            cmd = New OdbcCommand(Record, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            cmd.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            cmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            If cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaRigaListaMovimentazione_" & Chiave)
            End If

            ' The list date is touched only after the row update has succeeded. A failure here
            ' still returns False, so a caller that rolls back on False also undoes the row
            ' change.
            If AggiornaDataUltimoAggiornamentoLista Then
                If AggiornaDataAggiornamentoListaMovimentazione(DBdata, DBdataTran, ObjRiga.ChiaveLista, DataAggiornamento) = False Then
                    Throw New Exception("er_AggiornaDataAggiornamentoListaMovimentazione_" & CStr(ObjRiga.Chiave))
                End If
            End If

            Return True
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one list row and its pickings inside a new transaction, committing only if every
    ''' step succeeds and rolling back otherwise.
    ''' </summary>
    Public Function EliminaRigaListaMovimentazione(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If EliminaRigaListaMovimentazione(DBdata, DBdataTran, Chiave) = False Then
                Throw New Exception("er_EliminaRigaListaMovimentazione")
            End If
            DBdataTran.Commit()

            DBdata.Close()
            Return True
        Catch Ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads the row by key so that a missing row fails before anything is deleted. It then hands
    ''' the loaded object to the overload that performs the deletion.
    ''' </summary>
    Public Function EliminaRigaListaMovimentazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim ObjRiga As RigaListaMovimentazione

            ObjRiga = RecuperaRigaListaMovimentazione(DBdata, DBdataTran, Chiave)

            If ObjRiga.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaListaMovimentazione_" & Chiave)
            End If

            If EliminaRigaListaMovimentazione(DBdata, DBdataTran, ObjRiga) = False Then
                Throw New Exception("er_EliminaRigaListaMovimentazione_" & ObjRiga.Chiave)
            End If

            Return True
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row's pickings before the row itself, both on the caller's transaction. If
    ''' either step fails the method returns False without committing, and the rollback is left to
    ''' the caller.
    ''' </summary>
    Public Function EliminaRigaListaMovimentazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ObjRiga As RigaListaMovimentazione) As Boolean
        Try
            If EliminaPrelieviRigaListaMovimentazione(DBdata, DBdataTran, ObjRiga.Chiave, False) = False Then
                Throw New Exception("er_EliminaPrelieviRigaListaMovimentazione_" & ObjRiga.Chiave)
            End If

            Dim CollChiave As New Specialized.StringCollection

            CollChiave.Add("CHIAVE=" & ObjRiga.Chiave)

            ' Exactly one deleted row is required; zero or several deleted rows are reported as
            ' failure.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_maga_list_rows", CollChiave, True) <> 1 Then
                Throw New Exception("er_EliminaRigaListaMovimentazione")
            End If

            Return True
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that sets a row state in its own transaction and rolls back if the inner overload
    ''' returns False.
    ''' </summary>
    Public Function SettaStatoRigaListaMovimentazione(ByVal ChiaveRiga As Integer, ByVal StatoLista As StatoListaMovimentazione, ByVal AggiornaLista As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If SettaStatoRigaListaMovimentazione(DBdata, DBdataTran, ChiaveRiga, StatoLista, AggiornaLista) = False Then
                Throw New Exception("er_AggiornaStatoRigaListaMovimentazione")
            End If
            DBdataTran.Commit()

            DBdata.Close()
            Return True
        Catch Ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes the given state straight into STATOLISTA through Utility.SetFlag, without checking it
    ''' against picked quantities the way AggiornaQuantitaCompletataRigaListaMovimentazione does.
    ''' The row is read first to confirm it exists and to learn its ChiaveLista. That key is needed
    ''' when AggiornaLista asks for the parent list's state to be refreshed after the row change.
    ''' </summary>
    Public Function SettaStatoRigaListaMovimentazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal StatoLista As StatoListaMovimentazione, ByVal AggiornaLista As Boolean) As Boolean
        Try
            Dim ObjRiga As RigaListaMovimentazione

            ObjRiga = RecuperaRigaListaMovimentazione(DBdata, DBdataTran, ChiaveRiga)

            If ObjRiga.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaListaMovimentazione")
            End If

            Dim CollChiave As New Specialized.StringCollection

            CollChiave.Add("CHIAVE=" & ChiaveRiga)

            ' A count other than one updated row fails the call before the list is touched.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_maga_list_rows", StatoLista, "STATOLISTA", CollChiave) <> 1 Then
                Throw New Exception("er_AggiornaStatoRigaListaMovimentazione")
            End If

            If AggiornaLista Then
                If AggiornaStatoListaMovimentazione(DBdata, DBdataTran, ObjRiga.ChiaveLista) = False Then
                    Throw New Exception("er_AggiornaStatoListaMovimentazione")
                End If
            End If

            Return True
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Questa funzione esegue il calcolo del peso dei prelievi su una riga lista
    ''' </summary>
    Public Function CalcolaPesoPrelievi(ByVal ChiaveRigaLista As Integer) As Decimal
        ' Opens a connection without a transaction just for this total. On any error the Decimal
        ' function returns Nothing, which is 0, so a failure cannot be told apart from a row with
        ' no weight.
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Risultato As Decimal
            Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
            Risultato = CalcolaPesoPrelievi(DBdata, DBdataTran, ChiaveRigaLista)

            DBdata.Close()
            Return Risultato
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Questa funzione esegue il calcolo del peso dei prelievi su una riga lista
    ''' </summary>
    Public Function CalcolaPesoPrelievi(ByRef DBdata As OdbcConnection, ByVal ChiaveRigaLista As Integer) As Decimal
        Try
            Return CalcolaPesoPrelievi(DBdata, Nothing, ChiaveRigaLista)
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Questa funzione esegue il calcolo del peso dei prelievi su una riga lista
    ''' </summary>
    Public Function CalcolaPesoPrelievi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaLista As Integer) As Decimal
        ' Groups the row's active pickings by weight unit, converts each group's sum with
        ' Utility.ConversionePesoProdotti and adds the converted values. Weights recorded in
        ' different units are therefore summed only after conversion: two groups, one per unit,
        ' each go through the conversion once before the addition.
        Try
            Dim PesoTotale As Decimal = 0
            Dim Sql As String
            ' COALESCE turns a group whose PESO values are all NULL into -1, and that -1 is passed
            ' to the conversion and added like any other weight. The company is inlined here with
            ' quotes doubled, rather than bound as a parameter as in the other queries.
            Sql = "SELECT UMPESO, COALESCE(SUM(PESO),-1) AS PESO" & _
                      " FROM dt_maga_list_prel" & _
                      " WHERE (STATO IS NULL OR STATO='')" & _
                      " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
            Sql &= " AND CHIAVERIGALISTA = " & ChiaveRigaLista & " GROUP BY UMPESO;"
            Dim RigheDati As IEnumerator(Of DataRow)

            RigheDati = Utility.GetIEnumerator(DBdata, DBdataTran, Sql)

            ' A Nothing enumerator is treated as a query failure. An empty result simply skips the
            ' loop and returns 0.
            If RigheDati Is Nothing Then
                Throw New Exception("er_GetIEnumerator " & Sql)
            End If

            While RigheDati.MoveNext
                PesoTotale += Utility.ConversionePesoProdotti(DBdata, DBdataTran, Convert.ToString(RigheDati.Current("UMPESO")), CDec(RigheDati.Current("PESO")))
            End While

            Return PesoTotale
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Highest pallet number used by any active picking across all rows of one list. The overloads
    ''' differ only in whether the caller supplies the connection and transaction, and -1 signals an
    ''' error.
    ''' </summary>
    Public Function RecuperaNumeroPalletMassimo(ByVal ChiaveLista As Integer) As Integer
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Risultato As Integer
            Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
            Risultato = RecuperaNumeroPalletMassimo(DBdata, DBdataTran, ChiaveLista)

            DBdata.Close()
            Return Risultato
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers with an open connection and no transaction; passes Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaNumeroPalletMassimo(ByRef DBdata As OdbcConnection, ByVal ChiaveLista As Integer) As Integer
        Try
            Return RecuperaNumeroPalletMassimo(DBdata, Nothing, ChiaveLista)
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return -1
        End Try
    End Function

    Public Function RecuperaNumeroPalletMassimo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveLista As Integer) As Integer
        Try
            Dim Sql As String
            ' With no matching pickings MAX is NULL and COALESCE returns 1. An empty list and a
            ' list whose highest pallet is 1 therefore give the same answer.
            Sql = "SELECT COALESCE(MAX(NUMPALLET),1)" & _
                      " FROM dt_maga_list_prel" & _
                      " WHERE (STATO IS NULL OR STATO='')" & _
                      " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            Sql &= " AND CHIAVERIGALISTA IN (SELECT CHIAVE FROM dt_maga_list_rows where CHIAVELISTA = " & ChiaveLista & ")"
            Dim cmd As OdbcCommand = Nothing

            ' The transaction is attached only when one is given, so the same body also serves the
            ' connection-only overload, which passes Nothing.
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(Sql, DBdata)
            Else
                cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            cmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            ' The single ? is bound to the current company, or to an empty string when none is
            ' set, and CInt converts the scalar result.
            Return CInt(cmd.ExecuteScalar)
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Same lookup as the pallet number, applied to NUMCOLLO: the highest parcel number over the
    ''' list's active pickings, 1 when there are none and -1 on error.
    ''' </summary>
    Public Function RecuperaNumeroColloMassimo(ByVal ChiaveLista As Integer) As Integer
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Risultato As Integer
            Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
            Risultato = RecuperaNumeroColloMassimo(DBdata, DBdataTran, ChiaveLista)

            DBdata.Close()
            Return Risultato
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Connection-only overload; passes Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaNumeroColloMassimo(ByRef DBdata As OdbcConnection, ByVal ChiaveLista As Integer) As Integer
        Try
            Return RecuperaNumeroColloMassimo(DBdata, Nothing, ChiaveLista)
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return -1
        End Try
    End Function

    Public Function RecuperaNumeroColloMassimo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveLista As Integer) As Integer
        Try
            Dim Sql As String
            Sql = "SELECT COALESCE(MAX(NUMCOLLO),1)" & _
                      " FROM dt_maga_list_prel" & _
                      " WHERE (STATO IS NULL OR STATO='')" & _
                      " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            ' The subquery selects every row of the list by CHIAVELISTA with no company filter;
            ' only the pickings themselves are filtered on DITTA.
            Sql &= " AND CHIAVERIGALISTA IN (SELECT CHIAVE FROM dt_maga_list_rows where CHIAVELISTA = " & ChiaveLista & ")"
            Dim cmd As OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(Sql, DBdata)
            Else
                cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            cmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Return CInt(cmd.ExecuteScalar)
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return -1
        End Try
    End Function

#End Region

#Region "Gestione Prelievi Lista Movimentazione"
    ''' <summary>
    ''' Copies every column of the current DataRow into a new picking object by column name, relying
    ''' on late-bound conversion to each property's type. The enumerator must already be positioned
    ''' on a row by MoveNext. Any failed conversion is logged and yields Nothing instead of a partly
    ''' filled object.
    ''' </summary>
    Private Function RiempiStrutturaPrelievoListaMovimentazione(ByVal RigheDati As IEnumerator(Of DataRow)) As PrelievoListaMovimentazione
        Dim ObjPrel As PrelievoListaMovimentazione

        Try
            ObjPrel = New PrelievoListaMovimentazione

            With RigheDati
                ObjPrel.Chiave = .Current("CHIAVE")
                ObjPrel.ChiaveRigaLista = .Current("CHIAVERIGALISTA")
                ObjPrel.Data = .Current("DATA")
                ObjPrel.Quantita = .Current("QUANTITA")
                ObjPrel.ChiaveLotto = .Current("CHIAVELOTTO")
                ObjPrel.ChiaveTestataLotto = .Current("CHIAVETESTATALOTTO")
                ObjPrel.MagazzinoOrigine = .Current("MAGAZZINOORIGINE")
                ObjPrel.MagazzinoDestinazione = .Current("MAGAZZINODESTINAZIONE")
                ObjPrel.UbicazioneOrigine = .Current("UBICAZIONEORIGINE")
                ObjPrel.UbicazioneDestinazione = .Current("UBICAZIONEDESTINAZIONE")
                ObjPrel.OrigineRiga = .Current("ORIGINERIGA")
                ObjPrel.SerialeEtichetta = .Current("SERIALEETICHETTA")
                ObjPrel.CodiceSerialeProdotto = .Current("CODICESERIALEPRODOTTO")
                ObjPrel.UMPeso = .Current("UMPESO")
                ObjPrel.Peso = .Current("PESO")
                ObjPrel.NumeroPallet = .Current("NUMPALLET")
                ObjPrel.NumeroCollo = .Current("NUMCOLLO")
                ObjPrel.ChiaveReclamo = .Current("CHIAVERECLAMO")
                ObjPrel.CodicePallet = .Current("CODICEPALLET")
                ObjPrel.CodiceBox = .Current("CODICEBOX")
            End With

            Return ObjPrel
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that opens a connection, reads without a transaction and closes it on every path;
    ''' errors return Nothing.
    ''' </summary>
    Public Function RecuperaPrelievoListaMovimentazione(ByVal Chiave As Integer) As PrelievoListaMovimentazione
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim RiturnaRiga As PrelievoListaMovimentazione
            Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
            RiturnaRiga = RecuperaPrelievoListaMovimentazione(DBdata, DBdataTran, Chiave)


            DBdata.Close()
            Return RiturnaRiga
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaPrelievoListaMovimentazione(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As PrelievoListaMovimentazione
        Try

            Return RecuperaPrelievoListaMovimentazione(DBdata, Nothing, Chiave)

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads one picking by key, with no company or STATO filter. If nothing matches, ObjPrel stays
    ''' Nothing. If several rows come back, each is mapped in turn and the last one is returned.
    ''' </summary>
    Public Function RecuperaPrelievoListaMovimentazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As PrelievoListaMovimentazione
        Try
            Dim ObjPrel As PrelievoListaMovimentazione
            Dim RigheDati As IEnumerator(Of DataRow)
            Dim Sql As String

            ObjPrel = Nothing

            Sql = "SELECT * FROM dt_maga_list_prel WHERE CHIAVE=" & Chiave
            RigheDati = Utility.GetIEnumerator(DBdata, DBdataTran, Sql)
            If RigheDati Is Nothing Then
                Throw New Exception("er_GetIEnumerator " & Sql)
            End If

            While RigheDati.MoveNext
                ObjPrel = RiempiStrutturaPrelievoListaMovimentazione(RigheDati)
            End While

            Return ObjPrel
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns all pickings of one list row through the overload that takes a connection and
    ''' transaction. OrderBy is passed through unchanged and defaults to CHIAVE. Errors return
    ''' Nothing rather than an empty list.
    ''' </summary>
    Public Function RecuperaPrelieviListaMovimentazione(ByVal ChiaveRigaLista As Integer, Optional ByVal OrderBy As String = "CHIAVE") As Collections.ArrayList
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim ArryRighe As Collections.ArrayList
            Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
            ArryRighe = RecuperaPrelieviListaMovimentazione(DBdata, DBdataTran, ChiaveRigaLista, OrderBy)


            DBdata.Close()
            Return ArryRighe
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers holding an open connection but no transaction; it passes Nothing as the
    ''' transaction and keeps the OrderBy default of CHIAVE.
    ''' </summary>
    Public Function RecuperaPrelieviListaMovimentazione(ByRef DBdata As OdbcConnection, ByVal ChiaveRigaLista As Integer, Optional ByVal OrderBy As String = "CHIAVE") As Collections.ArrayList
        Try
            Return RecuperaPrelieviListaMovimentazione(DBdata, Nothing, ChiaveRigaLista, OrderBy)
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
