' Reads lot quality-control records from the dt_lotti_co table and turns each row into a
' ControlloQualitaLotti object. Each lookup has three overloads. The first opens its own ODBC
' connection from Login.DBAziendaString and closes it in Finally. The second takes an open
' connection, and the third also takes an optional transaction. The first two delegate to the
' third, which builds the SQL, fills a DataTable and hands a row enumerator to
' RiempiStrutturaControlloQualitaLotti. Every method logs exceptions through Utility.LogRecord and
' returns Nothing instead of rethrowing, so Nothing means failure.
Imports System.Data.Odbc

Partial Public Class FunzioniControlloQualita

#Region "Strutture controllo Qualita"
    ''' <summary>
    ''' Expects the enumerator already advanced by MoveNext so Current is a DataRow. Current is
    ''' late-bound, so each column is read by name and implicitly converted to the property's type.
    ''' A missing column or a value that cannot convert throws; the error is logged and Nothing is
    ''' returned.
    ''' </summary>
    Private Function RiempiStrutturaControlloQualitaLotti(ByVal RigheDati As IEnumerator) As ControlloQualitaLotti
        Try
            Dim oControlloQualitaLotti As New ControlloQualitaLotti
            oControlloQualitaLotti.Chiave = RigheDati.Current("CHIAVE")
            oControlloQualitaLotti.ChiaveTestataLotto = RigheDati.Current("CHIAVETESTATALOTTO")
            oControlloQualitaLotti.ChiaveLottoGiacenze = RigheDati.Current("CHIAVELOTTOGIACENZE")
            oControlloQualitaLotti.NumeroControllo = RigheDati.Current("NUMEROCONTROLLO")
            oControlloQualitaLotti.DataControllo = RigheDati.Current("DATACONTROLLO")
            oControlloQualitaLotti.Descrizione = RigheDati.Current("DESCRIZIONE")
            oControlloQualitaLotti.FaseControllo = RigheDati.Current("FASECONTROLLO")
            oControlloQualitaLotti.LivelloIspezione = RigheDati.Current("LIVELLOISPEZIONE")
            oControlloQualitaLotti.AQL = RigheDati.Current("AQL")
            oControlloQualitaLotti.pianoIspezione = RigheDati.Current("PIANOISPEZIONE")
            oControlloQualitaLotti.QuantitaLotto = RigheDati.Current("QUANTITALOTTO")
            oControlloQualitaLotti.QuantitaDaControllare = RigheDati.Current("QUANTITADACONTROLLARE")
            oControlloQualitaLotti.QuantitaControllata = RigheDati.Current("QUANTITACONTROLLATA")
            oControlloQualitaLotti.QuantitaDifettosa = RigheDati.Current("QUANTITADIFETTOSA")
            oControlloQualitaLotti.PercDifetti = RigheDati.Current("PERCDIFETTI")
            oControlloQualitaLotti.Esito = RigheDati.Current("ESITO")
            oControlloQualitaLotti.Osservazione = RigheDati.Current("OSSERVAZIONE")
            oControlloQualitaLotti.NotaOsservazione = RigheDati.Current("NOTAOSSERVAZIONE")
            oControlloQualitaLotti.Azione = RigheDati.Current("AZIONE")
            oControlloQualitaLotti.MagazzinoDestinazione = RigheDati.Current("MAGAZZINODESTINAZIONE")
            oControlloQualitaLotti.Respinti = RigheDati.Current("RESPINTI")
            oControlloQualitaLotti.Laboratorio = RigheDati.Current("LABORATORIO")
            ' Appending "" turns a null column into an empty string, so the Select never fails on
            ' null. "C", "A" and "F" map to Confermato, BenestareAvvio and Finito; any other
            ' value, including empty, becomes NonConfermato.
            Select Case RigheDati.Current("STATOCONTROLLO") & ""
                Case "C"
                    oControlloQualitaLotti.StatoControllo = StatoControlloQualitaLotti.Confermato
                Case "A"
                    oControlloQualitaLotti.StatoControllo = StatoControlloQualitaLotti.BenestareAvvio
                Case "F"
                    oControlloQualitaLotti.StatoControllo = StatoControlloQualitaLotti.Finito
                Case Else
                    oControlloQualitaLotti.StatoControllo = StatoControlloQualitaLotti.NonConfermato
            End Select
            oControlloQualitaLotti.Dipendente = RigheDati.Current("DIPENDENTE")
            oControlloQualitaLotti.DataEsito = RigheDati.Current("DATAESITO")
            oControlloQualitaLotti.TipoControllo = RigheDati.Current("TIPOCONTROLLO")
            oControlloQualitaLotti.Nota = RigheDati.Current("NOTA")
            Return oControlloQualitaLotti
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The Return value is computed before Finally runs, so the connection is closed only after the
    ''' query has finished.
    ''' </summary>
    Function RecuperaControlloQualitaLotti(ByVal Chiave As Integer) As ControlloQualitaLotti
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Return RecuperaControlloQualitaLotti(DBData, Nothing, Chiave)
        Catch ex As Exception
            Call Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            ' The state check closes the connection only when Open succeeded and left it open.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Passes Nothing as the transaction, so the command runs outside any transaction; the caller
    ''' keeps ownership of the connection, which stays open.
    ''' </summary>
    Function RecuperaControlloQualitaLotti(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As ControlloQualitaLotti
        Try
            Return RecuperaControlloQualitaLotti(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Call Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    Function RecuperaControlloQualitaLotti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As ControlloQualitaLotti
        Try
            Dim sSQL As String
            ' Rows with a null or empty DITTA are shared and match any company; otherwise DITTA
            ' must equal Login.Azienda. That value is bound to the ? placeholder, which ODBC fills
            ' by position, not by name.
            sSQL = "SELECT * FROM dt_lotti_co WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            ' The key is validated as a number and inlined as a quoted literal; for example,
            ' Chiave 42 gives CHIAVE='42'.
            sSQL = sSQL & " AND CHIAVE='" & Utility.ValidateString(Chiave & "", TelnoVan.TelnoVan.MatchType.Number) & "'"
            Dim cmdMySql As Odbc.OdbcCommand = Nothing
            ' A command on a connection with a pending transaction must be enlisted in it, so the
            ' transaction is passed whenever the caller supplies one.
            If DBdataTran Is Nothing Then
                cmdMySql = New Odbc.OdbcCommand(sSQL, DBdata)
            Else
                cmdMySql = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            ' This is the only parameter, so it binds to the single ? in the SQL; the name
            ' "@DITTA" has no effect on binding.
            cmdMySql.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim myDA As New Odbc.OdbcDataAdapter(cmdMySql)
            Dim dtTemp As New DataTable
            myDA.Fill(dtTemp)
            Dim RigheDati As System.Collections.IEnumerator = dtTemp.Rows.GetEnumerator()
            ' When no row matches, this freshly created empty object is returned rather than
            ' Nothing, so "not found" and "error" stay distinguishable for the caller.
            Dim oControlloQualitaLotti As New ControlloQualitaLotti
            ' If several rows match, each overwrites the previous one and the last row read wins.
            ' With no ORDER BY, which row comes last is up to the database.
            While RigheDati.MoveNext
                oControlloQualitaLotti = RiempiStrutturaControlloQualitaLotti(RigheDati)
            End While
            Return oControlloQualitaLotti
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same connection-owning pattern as the key lookup, but it selects by stock-lot key and
    ''' control type.
    ''' </summary>
    Function RecuperaControlloQualitaLottiDaChiaveLottoGiacenze(ByVal ChiaveLottoGiacenze As Integer, ByVal TipoControllo As TipoControllo) As ControlloQualitaLotti
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Return RecuperaControlloQualitaLottiDaChiaveLottoGiacenze(DBData, Nothing, ChiaveLottoGiacenze, TipoControllo)
        Catch ex As Exception
            Call Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Function RecuperaControlloQualitaLottiDaChiaveLottoGiacenze(ByRef DBdata As OdbcConnection, ByVal ChiaveLottoGiacenze As Integer, ByVal TipoControllo As TipoControllo) As ControlloQualitaLotti
        Try
            Return RecuperaControlloQualitaLottiDaChiaveLottoGiacenze(DBdata, Nothing, ChiaveLottoGiacenze, TipoControllo)
        Catch ex As Exception
            Call Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    Function RecuperaControlloQualitaLottiDaChiaveLottoGiacenze(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveLottoGiacenze As Integer, ByVal TipoControllo As TipoControllo) As ControlloQualitaLotti
        Try
            Dim sSQL As String
            ' Both values are inlined; the enum concatenates as its numeric value. For example,
            ' ChiaveLottoGiacenze 15 with a TipoControllo whose value is 2 gives
            ' CHIAVELOTTOGIACENZE=15 AND TIPOCONTROLLO=2. Unlike the key lookup, there is no DITTA
            ' filter.
            sSQL = "SELECT * FROM dt_lotti_co WHERE CHIAVELOTTOGIACENZE=" & ChiaveLottoGiacenze & " AND TIPOCONTROLLO=" & TipoControllo
            Dim cmdMySql As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmdMySql = New Odbc.OdbcCommand(sSQL, DBdata)
            Else
                cmdMySql = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            Dim myDA As New Odbc.OdbcDataAdapter(cmdMySql)
            Dim dtTemp As New DataTable
            myDA.Fill(dtTemp)
            Dim RigheDati As System.Collections.IEnumerator = dtTemp.Rows.GetEnumerator()
            ' Empty object returned when nothing matches; with several matches the last row read
            ' wins.
            Dim oControlloQualitaLotti As New ControlloQualitaLotti
            While RigheDati.MoveNext
                oControlloQualitaLotti = RiempiStrutturaControlloQualitaLotti(RigheDati)
            End While
            Return oControlloQualitaLotti
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens and closes its own connection, and selects by lot header key and control type.
    ''' </summary>
    Function RecuperaControlloQualitaLottiDaChiaveTestataLotto(ByVal ChiaveTestataLotto As Integer, ByVal TipoControllo As TipoControllo) As ControlloQualitaLotti
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Return RecuperaControlloQualitaLottiDaChiaveTestataLotto(DBData, Nothing, ChiaveTestataLotto, TipoControllo)
        Catch ex As Exception
            Call Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Function RecuperaControlloQualitaLottiDaChiaveTestataLotto(ByRef DBdata As OdbcConnection, ByVal ChiaveTestataLotto As Integer, ByVal TipoControllo As TipoControllo) As ControlloQualitaLotti
        Try
            Return RecuperaControlloQualitaLottiDaChiaveTestataLotto(DBdata, Nothing, ChiaveTestataLotto, TipoControllo)
        Catch ex As Exception
            Call Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    Function RecuperaControlloQualitaLottiDaChiaveTestataLotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTestataLotto As Integer, ByVal TipoControllo As TipoControllo) As ControlloQualitaLotti
        Try
            Dim sSQL As String
            ' Inlines the header key and the numeric enum value; there is no company filter, so
            ' any DITTA matches.
            sSQL = "SELECT * FROM dt_lotti_co WHERE CHIAVETESTATALOTTO=" & ChiaveTestataLotto & " AND TIPOCONTROLLO=" & TipoControllo
            Dim cmdMySql As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmdMySql = New Odbc.OdbcCommand(sSQL, DBdata)
            Else
                cmdMySql = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            Dim myDA As New Odbc.OdbcDataAdapter(cmdMySql)
            Dim dtTemp As New DataTable
            myDA.Fill(dtTemp)
            Dim RigheDati As System.Collections.IEnumerator = dtTemp.Rows.GetEnumerator()
            Dim oControlloQualitaLotti As New ControlloQualitaLotti
            While RigheDati.MoveNext
                oControlloQualitaLotti = RiempiStrutturaControlloQualitaLotti(RigheDati)
            End While
            Return oControlloQualitaLotti
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every control for a lot header, using a connection it opens and always closes.
    ''' </summary>
    Function RecuperaListaControlliQualitaLottiDaChiaveTestataLotto(ByVal ChiaveTestataLotto As Integer) As System.Collections.ArrayList
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Return RecuperaListaControlliQualitaLottiDaChiaveTestataLotto(DBData, Nothing, ChiaveTestataLotto)
        Catch ex As Exception
            Call Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Function RecuperaListaControlliQualitaLottiDaChiaveTestataLotto(ByRef DBdata As OdbcConnection, ByVal ChiaveTestataLotto As Integer) As System.Collections.ArrayList
        Try
            Return RecuperaListaControlliQualitaLottiDaChiaveTestataLotto(DBdata, Nothing, ChiaveTestataLotto)
        Catch ex As Exception
            Call Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike the single-record lookups, this one collects every matching row. It returns an empty
    ''' ArrayList when none match and Nothing only on error.
    ''' </summary>
    Function RecuperaListaControlliQualitaLottiDaChiaveTestataLotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTestataLotto As Integer) As System.Collections.ArrayList
        Try
            Dim oTmpList As New ArrayList()
            Dim sSQL As String
            ' There is no TIPOCONTROLLO filter, so controls of all types for the header are
            ' returned together.
            sSQL = "SELECT * FROM dt_lotti_co WHERE CHIAVETESTATALOTTO=" & ChiaveTestataLotto
            Dim cmdMySql As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmdMySql = New Odbc.OdbcCommand(sSQL, DBdata)
            Else
                cmdMySql = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            Dim myDA As New Odbc.OdbcDataAdapter(cmdMySql)
            Dim dtTemp As New DataTable
            myDA.Fill(dtTemp)
            Dim RigheDati As System.Collections.IEnumerator = dtTemp.Rows.GetEnumerator()
            Dim oControlloQualitaLotti As New ControlloQualitaLotti
            While RigheDati.MoveNext
                ' A row that fails to map is added as Nothing, so consumers should expect Nothing
                ' elements.
                oTmpList.Add(RiempiStrutturaControlloQualitaLotti(RigheDati))
            End While
            Return oTmpList
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds the quality control tied to a production phase, given the phase key, on a connection
    ''' it manages itself.
    ''' </summary>
    Function RecuperaControlloQualitaLottoSuFaseProduzione(ByVal ChiaveFase As Integer) As ControlloQualitaLotti
        Dim oControlloQualitaLotti As ControlloQualitaLotti

        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            oControlloQualitaLotti = RecuperaControlloQualitaLottoSuFaseProduzione(DBData, Nothing, ChiaveFase)
            ' The explicit Close makes the Finally state check skip a second close on the normal
            ' path.
            DBData.Close()
            Return oControlloQualitaLotti
        Catch ex As Exception
            Call Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Function RecuperaControlloQualitaLottoSuFaseProduzione(ByRef DBdata As OdbcConnection, ByVal ChiaveFase As Integer) As ControlloQualitaLotti
        Try
            Return RecuperaControlloQualitaLottoSuFaseProduzione(DBdata, Nothing, ChiaveFase)
        Catch ex As Exception
            Call Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Resolves the phase key to its FasediProduzione record on the same connection and
    ''' transaction, then delegates to the overload that takes the phase object.
    ''' </summary>
    Function RecuperaControlloQualitaLottoSuFaseProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFase As Integer) As ControlloQualitaLotti
        Try
            Dim oFunzioniOrdiniProduzione As New FunzioniOrdiniProduzione(Login)
            Dim oFasediProduzione As FunzioniOrdiniProduzione.FasediProduzione = oFunzioniOrdiniProduzione.RecuperaFasediProduzione(DBdata, DBdataTran, ChiaveFase)
            ' A phase Chiave of zero or less is treated as "not found" and raised as an exception.
            ' It is then logged and turned into Nothing, so a missing phase returns Nothing
            ' instead of an empty object.
            If oFasediProduzione.Chiave <= 0 Then
                Throw New Exception("er_FasediProduzione")
            End If

            Dim oControlloQualitaLotti As ControlloQualitaLotti = RecuperaControlloQualitaLottoSuFaseProduzione(DBdata, DBdataTran, oFasediProduzione)
            Return oControlloQualitaLotti
        Catch ex As Exception
            Call Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Locates the lot header created by internal production for the phase's order. It then selects
    ''' the control whose FASECONTROLLO equals the phase code.
    ''' </summary>
    Function RecuperaControlloQualitaLottoSuFaseProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal FaseProd As FunzioniOrdiniProduzione.FasediProduzione) As ControlloQualitaLotti
        Try
            Dim oControlloQualitaLotti As New ControlloQualitaLotti
            ' The lot headers are looked up by origin type ProduzioneInterna, with 0 and the
            ' phase's ChiaveOrdine as the origin arguments. If this returns Nothing, the Count
            ' below throws and the method returns Nothing.
            Dim ListaTestateLotti As ArrayList = RecuperaTestateLottiDaOrigine(DBdata, DBdataTran, TipoRiferimentoOrigineLotto.ProduzioneInterna, 0, FaseProd.ChiaveOrdine)
            ' The query runs only when exactly one header exists; zero or several headers skip it
            ' and return the empty object.
            If ListaTestateLotti.Count = 1 Then
                Dim oTestataLotto As TestataLotto = ListaTestateLotti.Item(0)
                ' A header with Chiave of zero or less is turned into a logged exception, so the
                ' method returns Nothing.
                If oTestataLotto.Chiave <= 0 Then
                    Throw New Exception("er_TestataLotto")
                End If

                Dim sSQL As String
                sSQL = "SELECT * FROM dt_lotti_co WHERE CHIAVETESTATALOTTO=" & oTestataLotto.Chiave
                ' The header key is inlined while the phase code is bound through the single
                ' positional ? placeholder.
                sSQL = sSQL & " AND FASECONTROLLO=?"
                Dim cmdMySql As Odbc.OdbcCommand = Nothing
                If DBdataTran Is Nothing Then
                    cmdMySql = New Odbc.OdbcCommand(sSQL, DBdata)
                Else
                    cmdMySql = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
                End If
                ' Appending "" turns a null CodiceFase into an empty string, so the placeholder
                ' always receives a string.
                cmdMySql.Parameters.AddWithValue("@FASECONTROLLO", FaseProd.CodiceFase & "")
                Dim myDA As New Odbc.OdbcDataAdapter(cmdMySql)
                Dim dtTemp As New DataTable
                myDA.Fill(dtTemp)
                Dim RigheDati As System.Collections.IEnumerator = dtTemp.Rows.GetEnumerator()
                While RigheDati.MoveNext
                    oControlloQualitaLotti = RiempiStrutturaControlloQualitaLotti(RigheDati)
                End While
            End If
            ' Returns the empty object when the header count is not one or no row matches the
            ' phase code; with several matching rows the last read wins.
            Return oControlloQualitaLotti
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

End Class
