' Manages notes on the header of a transport delivery note (DDT) and keeps the header's summary
' fields in step with its rows. Public operations come in pairs: one variant opens its own ODBC
' connection and transaction from the login's company connection string and calls an overload that
' takes an open connection and transaction. The outer variant commits on success, and it rolls
' back and logs on failure. The inner overload does the work, so a caller can combine several
' steps in one transaction. Inserting, editing and deleting a note go through FunzioniCommenti on
' dt_ddttra_head_note and can end with AggiornaTestataDDTTrasporto, which recomputes the header
' from its rows and invalidates stored printed versions. Every method logs caught errors through
' Utility.LogRecord and reports them as False or Nothing instead of rethrowing.
Imports System.IO
Imports System.Collections.Specialized
Imports Siberix.ReportWriter

Imports TelnoVan.TelnoVan
Imports System.Math

Partial Public Class FunzioniDDTTrasporto

    ''' <summary>
    ''' Inserisce una nota sulla testata del DDT di trasporto
    ''' </summary>
    Public Function InserisciNotaTestataDDTTrasporto(ChiaveTestata As Integer, _
                                           Nota As String, _
                                           Posizione As String, _
                                           RiportaNotaSuDDT As Boolean, _
                                           ArgomentoNota As String, _
                                           DataScadenza As Integer, _
                                           TipoNota As FunzioniCommenti.TipoNota, _
                                           ifAggiornaTestataDDTTrasporto As Boolean) As Boolean

        ' The connection is created outside the Try but opened inside it, so the Finally block can
        ' always inspect its state.
        Dim DBdata As New Odbc.OdbcConnection
        ' The transaction starts as Nothing, so the Catch block can tell whether BeginTransaction
        ' was reached before it tries to roll back.
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            ' The inner overload logs its own errors and returns False instead of throwing.
            ' Turning that False into an exception sends control to the rollback path.
            If Not InserisciNotaTestataDDTTrasporto(DBdata, DBdataTran, ChiaveTestata, Nota, _
                                                    Posizione, RiportaNotaSuDDT, ArgomentoNota, DataScadenza, _
                                                    TipoNota, ifAggiornaTestataDDTTrasporto) Then
                Throw New Exception("er_InserisciNotaTestataDDTTrasporto")
            End If
            ' The commit happens only after the note insert and the optional header refresh have
            ' both succeeded, so the two changes persist together or not at all.
            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            ' This closes the connection when an exception left it open. After the normal Close in
            ' the Try block, the check is false.
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Inserisce una nota sulla testata del DDT di trasporto
    ''' </summary>
    Public Function InserisciNotaTestataDDTTrasporto(ByRef DBdata As Odbc.OdbcConnection, _
                                                     ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                     ChiaveTestata As Integer, _
                                                     Nota As String, _
                                                     Posizione As String, _
                                                     RiportaNotaSuDDT As Boolean, _
                                                     ArgomentoNota As String, _
                                                     DataScadenza As Integer, _
                                                     TipoNota As FunzioniCommenti.TipoNota, _
                                                     ifAggiornaTestataDDTTrasporto As Boolean _
                                                     ) As Boolean

        Try
            Dim f As New FunzioniCommenti(Me.Login)

            ' Each key-value pair becomes an extra column of the new note row beside the note
            ' text. CHIAVEDDT links the note to its header, and DDT stores the flag as the
            ' lowercase text "true" or "false".
            Dim CampiAddizionali As New Hashtable
            CampiAddizionali.Add("CHIAVEDDT", ChiaveTestata)
            CampiAddizionali.Add("DDT", RiportaNotaSuDDT.ToString.ToLower)
            CampiAddizionali.Add("POSIZIONE", Posizione)
            ' The enum is reduced to its integer value, so the TIPONOTA column receives a number
            ' and not the member name.
            CampiAddizionali.Add("TIPONOTA", Integer.Parse(CInt(TipoNota)))
            CampiAddizionali.Add("ARGOMENTONOTA", ArgomentoNota)
            CampiAddizionali.Add("UTENTECREAZIONE", Me.Login.Utente)
            CampiAddizionali.Add("DATASCADENZA", DataScadenza)
            ' The creation timestamp uses a fixed "yyyy-MM-dd HH:mm:ss" pattern with the invariant
            ' culture, so the text does not depend on the server's regional settings.
            CampiAddizionali.Add("DATACREAZIONE", Date.Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))

            ' A result of zero or less from InserisciNuovoCommento counts as failure. The
            ' exception carries that failure to the outer rollback.
            If f.InserisciNuovoCommento(DBdata, DBdataTran, "dt_ddttra_head_note", CampiAddizionali, Nota, True, "", False, "", False) <= 0 Then
                Throw New Exception("er_InserisciNuovoCommento")
            End If

            ' When the flag is False, the header's derived fields and its STAMPATO flag stay
            ' untouched. A caller that needs them current must then call
            ' AggiornaTestataDDTTrasporto itself on the same transaction.
            If ifAggiornaTestataDDTTrasporto Then
                If Not AggiornaTestataDDTTrasporto(DBdata, DBdataTran, ChiaveTestata) Then
                    Throw New Exception("er_AggiornaTestataDDTTrasporto")
                End If
            End If

            Return True

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' This wrapper follows the same connection, transaction and rollback pattern as the insert
    ''' wrapper. The note is addressed by its own key instead of the header key.
    ''' </summary>
    Public Function ModificaNotaTestataDDTTrasporto(ChiaveNota As Integer,
                                       Nota As String,
                                       Posizione As String,
                                       RiportaNotaSuDDT As Boolean,
                                       ArgomentoNota As String,
                                       DataScadenza As Integer,
                                       ifAggiornaTestataDDTTrasporto As Boolean) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If Not ModificaNotaTestataDDTTrasporto(DBdata, DBdataTran, ChiaveNota, Nota, _
                                                    Posizione, RiportaNotaSuDDT, ArgomentoNota, DataScadenza, _
                                                    ifAggiornaTestataDDTTrasporto) Then
                Throw New Exception("er_ModificaNotaTestataDDTTrasporto")
            End If
            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function


    ''' <summary>
    ''' Modifica una nota sulla testata del DDT di trasporto
    ''' </summary>
    Private Function ModificaNotaTestataDDTTrasporto(ByRef DBdata As Odbc.OdbcConnection,
                                       ByRef DBdataTran As Odbc.OdbcTransaction,
                                       ChiaveNota As Integer,
                                       Nota As String,
                                       Posizione As String,
                                       RiportaNotaSuDDT As Boolean,
                                       ArgomentoNota As String,
                                       DataScadenza As Integer,
                                       ifAggiornaTestataDDTTrasporto As Boolean)
        Try
            Dim f As New FunzioniCommenti(Me.Login)

            ' The note is loaded first for two reasons: a key of zero or less means the note does
            ' not exist, and the loaded note provides CHIAVEDDT, the header key that the caller
            ' does not pass in.
            Dim ObjNotaTestataDDTTrasporto As FunzioniCommenti.Nota = RecuperaNotaTestataDDTTrasporto(DBdata, DBdataTran, ChiaveNota, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If ObjNotaTestataDDTTrasporto.Chiave <= 0 Then
                Throw New Exception("er_RecuperaNotaTestataDDTTrasporto")
            End If

            ' Unlike the insert, the edit passes ready-made "COLUMN=value" SQL fragments. Text
            ' values are wrapped in single quotes with inner quotes doubled, so l'ordine becomes
            ' 'l''ordine'. DATASCADENZA is written unquoted as a number.
            Dim CampiAddizionali As New StringCollection
            CampiAddizionali.Add("POSIZIONE='" + Replace(Posizione, "'", "''") + "'")
            CampiAddizionali.Add("DDT='" + RiportaNotaSuDDT.ToString.ToLower + "'")
            CampiAddizionali.Add("ARGOMENTONOTA='" + Replace(ArgomentoNota, "'", "''") + "'")
            CampiAddizionali.Add("DATASCADENZA=" + DataScadenza.ToString)

            ' Only position, print flag, topic and expiry are sent along with the text. Note type,
            ' creator and creation date are not in the fragment list.
            If Not f.ModificaCommento(DBdata, DBdataTran, "dt_ddttra_head_note", ChiaveNota,
                                        Nota, CampiAddizionali,
                                        False, True) Then
                Throw New Exception("er_ModificaCommento")
            End If

            If ifAggiornaTestataDDTTrasporto Then
                ' The header key comes from the note loaded before the change.
                If Not AggiornaTestataDDTTrasporto(DBdata, DBdataTran, ObjNotaTestataDDTTrasporto.CampiCodice.Item("CHIAVEDDT")) Then
                    Throw New Exception("er_AggiornaTestataDDTTrasporto")
                End If
            End If

            Return True

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' This wrapper follows the same open, begin, delegate, commit-or-rollback pattern as the other
    ''' public note operations.
    ''' </summary>
    Public Function EliminaNotaTestataDDTTrasporto(ChiaveNota As Integer, ifAggiornaTestataDDTTrasporto As Boolean) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If Not EliminaNotaTestataDDTTrasporto(DBdata, DBdataTran, ChiaveNota, ifAggiornaTestataDDTTrasporto) Then
                Throw New Exception("er_EliminaNotaTestataDDTTrasporto")
            End If
            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Elimina una nota sulla testata del DDT di trasporto
    ''' </summary>
    Private Function EliminaNotaTestataDDTTrasporto(ByRef DBdata As Odbc.OdbcConnection,
                                       ByRef DBdataTran As Odbc.OdbcTransaction,
                                       ChiaveNota As Integer,
                                       ifAggiornaTestataDDTTrasporto As Boolean)
        Try
            Dim f As New FunzioniCommenti(Me.Login)

            ' The note is read before it is deleted because its CHIAVEDDT, which the header
            ' refresh needs, can no longer be read once the row is gone.
            Dim ObjNotaTestataDDTTrasporto As FunzioniCommenti.Nota = RecuperaNotaTestataDDTTrasporto(DBdata, DBdataTran, ChiaveNota, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If ObjNotaTestataDDTTrasporto.Chiave <= 0 Then
                Throw New Exception("er_RecuperaNotaTestataDDTTrasporto")
            End If

            Dim CampiWhere As New StringCollection
            ' The condition matches the note row by key, with the integer written as a quoted
            ' literal.
            CampiWhere.Add("CHIAVE='" + ChiaveNota.ToString + "'")

            If Not f.EliminaCommento(DBdata, DBdataTran, "dt_ddttra_head_note", CampiWhere) Then
                Throw New Exception("er_eliminanota")
            End If

            If ifAggiornaTestataDDTTrasporto Then
                If Not AggiornaTestataDDTTrasporto(DBdata, DBdataTran, ObjNotaTestataDDTTrasporto.CampiCodice.Item("CHIAVEDDT")) Then
                    Throw New Exception("er_AggiornaTestataDDTTrasporto")
                End If
            End If

            Return True

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Aggiorna la testata del DDT di trasporto
    ''' </summary>
    Public Function AggiornaTestataDDTTrasporto(ChiaveDDT As Integer) As Boolean
        ' This runs the header refresh on its own in a new transaction, for callers that changed
        ' rows or notes without refreshing.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If Not AggiornaTestataDDTTrasporto(DBdata, DBdataTran, ChiaveDDT) Then
                Throw New Exception("er_AggiornaTestataDDTTrasporto")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' The header is recomputed from its current rows. Totals and lists are rebuilt from scratch
    ''' each time, so repeated calls give the same result for unchanged rows.
    ''' </summary>
    Public Function AggiornaTestataDDTTrasporto(ByRef DBdata As Odbc.OdbcConnection,
                                                ByRef DBdataTran As Odbc.OdbcTransaction,
                                                ChiaveDDT As Integer) As Boolean
        Try
            ' The header is read before the update. Its key confirms that it exists, and its old
            ' weights and printed flag drive the decisions below.
            Dim objDDTTraOri As FunzioniDDTTrasporto.TestataDDTTrasporto = RecuperaTestataDDTTrasporto(DBdata, DBdataTran, ChiaveDDT)
            If objDDTTraOri.Chiave <= 0 Then
                Throw New Exception("er_objDDTTraOri_" + ChiaveDDT.ToString)
            End If

            'righe
            Dim ArrRigheDati As ArrayList = RecuperaRigheDDTTrasporto(DBdata, DBdataTran, ChiaveDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")

            ' These accumulators run over all rows of the DDT. They collect distinct contract-work
            ' order keys and distinct job codes as comma-ended lists, count temporary rows, and
            ' sum the row weights.
            Dim KoContoLavoro As String = ""
            Dim KoCommessa As String = ""
            Dim PesoDerivato As Decimal = 0
            Dim RigheTemporanee As Integer = 0
            Dim RigoDati As RigaDDT
            For Each RigoDati In ArrRigheDati
                ' Rows with order key 0 are left out of the list. For example, keys 12, 1, 12 give
                ' "12,", then "12,1," (",1," is not inside ",12,"), and the second 12 is skipped.
                ' After trimming, the result is "12,1".
                If RigoDati.ChiaveOrdineContoLavoro <> 0 Then
                    ' Each key is stored followed by a comma, and the search looks for ",key," in
                    ' the list with a leading comma, so that a key already in the list is not added again.
                    If ("," & KoContoLavoro).IndexOf("," & RigoDati.ChiaveOrdineContoLavoro & ",") = -1 Then
                        KoContoLavoro = KoContoLavoro & RigoDati.ChiaveOrdineContoLavoro & ","
                    End If
                End If
                ' If(...) turns a Nothing code into an empty string, and codes made only of spaces
                ' are ignored. The duplicate check and the stored value use the code untrimmed.
                If If(RigoDati.CodiceCommessa, "").Trim <> "" Then
                    If ("," & KoCommessa).IndexOf("," & RigoDati.CodiceCommessa & ",") = -1 Then
                        KoCommessa = KoCommessa & RigoDati.CodiceCommessa & ","
                    End If
                End If
                If RigoDati.Temporanea Then
                    RigheTemporanee += 1
                End If
                ' The weight of every row is added, temporary rows included. Zero rows give a
                ' derived weight of 0.
                PesoDerivato += RigoDati.Peso
            Next
            'ritaglio virgola finale
            If KoContoLavoro.EndsWith(",") Then KoContoLavoro = KoContoLavoro.Remove(KoContoLavoro.Length - 1, 1)
            ' Only a final comma is removed. With no qualifying rows, the lists stay empty strings
            ' and the columns are set to ''.
            If KoCommessa.EndsWith(",") Then KoCommessa = KoCommessa.Remove(KoCommessa.Length - 1, 1)

            ' The statement is built as text. Only user and program are bound parameters, and they
            ' fill the ? markers in the order they are added. Numbers and the header key are
            ' inlined.
            Dim StrSql As String = "UPDATE dt_ddttra_head"
            StrSql &= " SET PWDATA=CURRENT_TIMESTAMP,"
            StrSql &= " PWUTENTE=?,"
            StrSql &= " PWPROGRAMMA=?,"
            ' Decimal.ToString follows the current culture, so replacing the comma yields a SQL
            ' decimal literal. For example, 12,5 under an Italian culture becomes 12.5.
            StrSql &= " PESODERIVATO=" & PesoDerivato.ToString.Replace(",", ".") & ","
            ' Net and gross weights follow the new sum only while they still equal the old derived
            ' weight. For example, with old derived 100, net 100 and gross 120, a new sum of 150
            ' sets net to 150 and leaves gross at 120.
            If objDDTTraOri.PesoNetto = objDDTTraOri.PesoDerivato Then StrSql &= " PESONETTO=" & PesoDerivato.ToString.Replace(",", ".") & ","
            If objDDTTraOri.PesoLordo = objDDTTraOri.PesoDerivato Then StrSql &= " PESOLORDO=" & PesoDerivato.ToString.Replace(",", ".") & ","
            ' The lists pass through ValidateString with MatchType.SqlString before being placed
            ' between quotes in the statement.
            StrSql &= " CHIAVIORDINICONTOLAVOROCOLLEGATI='" & Me.Utility.ValidateString(If(KoContoLavoro, ""), MatchType.SqlString) & "',"
            StrSql &= " RIFERIMENTICOMMESSE='" & Me.Utility.ValidateString(If(KoCommessa, ""), MatchType.SqlString) & "',"
            ' The flag is true as soon as at least one row is temporary, and false otherwise,
            ' including when there are no rows.
            If RigheTemporanee > 0 Then
                StrSql &= " PRESENZARIGHELIBERETEMP='true',"
            Else
                StrSql &= " PRESENZARIGHELIBERETEMP='false',"
            End If
            ' Every refresh marks the header as not printed, so any change routed through here
            ' requires a new print.
            StrSql &= " STAMPATO='false'"
            StrSql &= " WHERE CHIAVE=" & ChiaveDDT

            Dim RecordInseriti As Integer
            Dim CmdSql As New Odbc.OdbcCommand(StrSql, DBdata, DBdataTran)
            CmdSql.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            CmdSql.Parameters.AddWithValue("@PWPROGRAMMA", Me.Login.ApplicazioneDelTab & "")
            RecordInseriti = CmdSql.ExecuteNonQuery()
            ' Exactly one header row must change. Zero or several rows make the call fail, which
            ' lets an outer caller roll back.
            If RecordInseriti <> 1 Then
                Throw New Exception("er_AggiornaTestataDDTTrasporto")
            End If

            ' The printed flag read before the update is used here, because the update has just
            ' cleared it. A previously printed DDT has all its stored document versions marked
            ' obsolete.
            If objDDTTraOri.Stampato Then
                Dim objDocumentale As New FunzioniDocumentale(Me.Login)
                If Not objDocumentale.SettaObsoletoTutteVersioni(DBdata, DBdataTran, "DDTTRASPORTO", ChiaveDDT) Then
                    Throw New Exception("er_SettaObsoletoTutteVersioni_DDTTRA_" + ChiaveDDT.ToString)
                End If
            End If

            Return True

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' This copies the row at the enumerator's current position into a RigaDDT, so the caller must
    ''' already have advanced it with MoveNext. Values are assigned straight from the columns, and a
    ''' conversion error is logged and yields Nothing.
    ''' </summary>
    Private Function RiempiStrutturaRigaDDT(ByVal RigheDati As IEnumerator, ByVal ArrayNote As ArrayList) As RigaDDT
        Try
            Dim RigaDDT As New RigaDDT

            RigaDDT.Chiave = RigheDati.Current.Item("CHIAVE")
            RigaDDT.TipoElemento = RigheDati.Current.Item("TIPOELEMENTO")
            RigaDDT.CodiceElemento = RigheDati.Current.Item("CODICEELEMENTO")
            RigaDDT.MagazzinoOrigine = RigheDati.Current.Item("MAGAZZINOORIGINE")
            RigaDDT.MagazzinoDestinazione = RigheDati.Current.Item("MAGAZZINODESTINAZIONE")
            RigaDDT.Prodotto = RigheDati.Current.Item("PRODOTTO")
            RigaDDT.UnitaMisura = RigheDati.Current.Item("UM")
            RigaDDT.Quantita = RigheDati.Current.Item("QUANTITA")
            RigaDDT.DataCreazione = RigheDati.Current.Item("DATACREAZIONE")
            RigaDDT.NumeroRiga = RigheDati.Current.Item("NUMERORIGA")
            RigaDDT.ChiaveDDT = RigheDati.Current.Item("CHIAVEDDT")
            RigaDDT.NumeroDDT = RigheDati.Current.Item("NUMERODDT")
            RigaDDT.DataDDT = RigheDati.Current.Item("DATADDT")
            RigaDDT.ChiaveOrdineContoLavoro = RigheDati.Current.Item("CHIAVEORDINECONTOLAVORO")
            RigaDDT.ChiaveRigaOrdineContoLavoro = RigheDati.Current.Item("CHIAVERIGAORDINECONTOLAVORO")
            RigaDDT.ChiaveDistintaRigaOrdineContoLavoro = RigheDati.Current.Item("CHIAVEDISTINTARIGAORDINECONTOLAVORO")
            RigaDDT.CodiceCommessa = RigheDati.Current.Item("CODICECOMMESSA")
            ' Status letters A, P, C and T map to their states. Any other value, including an
            ' empty one, falls back to Aperta.
            Select Case RigheDati.Current.Item("STATODDT") & ""
                Case "A"
                    RigaDDT.StatoDDT = StatoDDTTrasporto.Aperta
                Case "P"
                    RigaDDT.StatoDDT = StatoDDTTrasporto.Parziale
                Case "C"
                    RigaDDT.StatoDDT = StatoDDTTrasporto.Chiusa
                Case "T"
                    RigaDDT.StatoDDT = StatoDDTTrasporto.Triangolata
                Case Else
                    RigaDDT.StatoDDT = StatoDDTTrasporto.Aperta
            End Select
            RigaDDT.QuantitaChiuduraDDT = RigheDati.Current.Item("QUANTITACHIUSURADDT")
            RigaDDT.Peso = RigheDati.Current.Item("PESO")
            RigaDDT.Causale = RigheDati.Current.Item("CAUSALE")
            RigaDDT.TipoRiga = RigheDati.Current.Item("TIPORIGA")
            RigaDDT.DescProdotto = RigheDati.Current.Item("DESCPRODOTTO")
            RigaDDT.Temporanea = RigheDati.Current.Item("TEMPORANEA")

            'inserisco le note
            If ArrayNote IsNot Nothing Then
                ' ArrayList.Clone gives the row its own shallow copy of the list, so later changes
                ' to the caller's list do not alter this row's note list.
                RigaDDT.ListaNote = ArrayNote.Clone
            End If

            RigaDDT.stato = RigheDati.Current.Item("STATO")

            Return RigaDDT
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' This is a read only: no transaction is opened, and the private connection is closed in every
    ''' path.
    ''' </summary>
    Public Function RecuperaRigaDDTTrasporto(ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaDDT
        Dim DBdata As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            Dim DBdataTran As Odbc.OdbcTransaction = Nothing

            ' Passing a Nothing transaction makes the inner overload create its command without a
            ' transaction.
            Dim RigaDDT As FunzioniDDTTrasporto.RigaDDT = RecuperaRigaDDTTrasporto(DBdata, DBdataTran, Chiave, _
                                                                                    RecuperaNote, ModalitaRecuperaNote)

            DBdata.Close()

            Return RigaDDT

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' This overload is for callers that hold an open connection but no transaction.
    ''' </summary>
    Public Function RecuperaRigaDDTTrasporto(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaDDT
        Try
            Dim DBdataTran As Odbc.OdbcTransaction = Nothing
            Return RecuperaRigaDDTTrasporto(DBdata, DBdataTran, Chiave, RecuperaNote, ModalitaRecuperaNote)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaRigaDDTTrasporto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As RigaDDT
        Try
            Dim RigaDDT As New RigaDDT

            ' The company code is bound as a parameter, and the integer key is inlined.
            Dim StrSql As String = "SELECT * " & _
                                 "FROM dt_ddttra_rows " & _
                                 "WHERE DITTA=? AND CHIAVE=" & Chiave

            Dim DBCommand As Odbc.OdbcCommand = Nothing

            ' The command is tied to the transaction only when one is supplied. ADO.NET requires
            ' this when the connection has a pending local transaction.
            If DBdataTran Is Nothing Then
                DBCommand = New Odbc.OdbcCommand(StrSql, DBdata)
            Else
                DBCommand = New Odbc.OdbcCommand(StrSql, DBdata, DBdataTran)
            End If
            DBCommand.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")

            Dim Dadapter As New Odbc.OdbcDataAdapter(DBCommand)
            Dim CampiVoce As New DataTable
            Dadapter.Fill(CampiVoce)

            Dim RighedatiVoce As IEnumerator = CampiVoce.Rows.GetEnumerator

            ' Every returned row is mapped, so with several matches the last one wins. With no
            ' match, the empty RigaDDT created at the start is returned, not Nothing.
            While RighedatiVoce.MoveNext()
                Dim ArrayNote As ArrayList = Nothing
                If RecuperaNote Then
                    ' Notes are fetched per row on the same connection and transaction, in the
                    ' requested format, before the row is mapped.
                    ArrayNote = RecuperaNoteRigaDDT(DBdata, DBdataTran, RighedatiVoce.Current.Item("CHIAVE"), ModalitaRecuperaNote)
                End If

                RigaDDT = RiempiStrutturaRigaDDT(RighedatiVoce, ArrayNote)

            End While

            Return RigaDDT

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' This wrapper opens its own connection for a list read and returns Nothing if anything fails.
    ''' </summary>
    Public Function RecuperaRigheDDTTrasporto(ByVal ChiaveDDT As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Dim DBdata As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            ' Without a transaction, the inner overload reads outside any transaction.
            Dim DBdataTran As Odbc.OdbcTransaction = Nothing

            Dim ArrRigheDati As ArrayList = RecuperaRigheDDTTrasporto(DBdata, DBdataTran, ChiaveDDT, _
                                                                      RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
            DBdata.Close()

            Return ArrRigheDati

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' This overload is for callers with an open connection but no transaction. It passes Nothing
    ''' on to the full overload.
    ''' </summary>
    Public Function RecuperaRigheDDTTrasporto(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveDDT As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Try
            Dim DBdataTran As Odbc.OdbcTransaction = Nothing
            Return RecuperaRigheDDTTrasporto(DBdata, DBdataTran, ChiaveDDT, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
