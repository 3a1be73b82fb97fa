' Queries two tables over ODBC: it counts rows in dt_ddtfor_tran, either all of them or those tied
' to an order key or order-line key, and it loads one header row from dt_ddtfor_head into a
' TestataDDTFornitore. Most operations come as a family of overloads. The version without a
' connection opens its own from Login.DBAziendaString and closes it in Finally. It then calls the
' version that takes an open connection, which passes Nothing as the transaction to the full
' version. The full version decides whether to enlist the command in the caller's transaction.
' Each function catches exceptions, logs them through Utility.LogRecord with Login.Utente and
' returns False or Nothing, so a failed query looks the same as an empty result.
Imports System.Data.Odbc

Partial Public Class FunzioniDDTFornitore
    ''' <summary>
    ''' Login supplies the connection string, the company code used to filter DITTA, and the user
    ''' name written with every logged exception.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' Utility is built from the same login, so logging uses the identity that issued the queries.
    ''' </summary>
    Public Sub New(LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    ''' <summary>
    ''' Opens and owns its own connection; callers that already hold a connection or a transaction
    ''' should use the overload that takes the connection.
    ''' </summary>
    Public Function CotrollaPresenzaRigheInTransito() As Boolean
        Dim DBData As New OdbcConnection


        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Ritorno As Boolean = CotrollaPresenzaRigheInTransito(DBData)

            ' Closes on the normal path before returning; the Finally block covers the path where
            ' Open or the query throws.
            DBData.Close()

            Return Ritorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            ' The State check stops a second Close when the normal path has already closed the
            ' connection.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Counts every transit row with no company, state or order filter, and leaves the caller's
    ''' connection open. The connection must already be open.
    ''' </summary>
    Public Function CotrollaPresenzaRigheInTransito(ByRef DBdata As OdbcConnection) As Boolean
        Try

            Dim Ritorno As Boolean = False

            Dim StrQ As String = "SELECT COUNT(*) FROM dt_ddtfor_tran"

            Dim Comando As New OdbcCommand(StrQ, DBdata)
            Dim Rit As Object = Comando.ExecuteScalar
            ' COUNT(*) normally returns a number, but Nothing and DBNull are checked before
            ' Int32.Parse; for example, a count of 3 gives True and 0 gives False.
            If Not Rit Is Nothing AndAlso Not Rit Is DBNull.Value AndAlso Int32.Parse(Rit) > 0 Then Ritorno = True

            Return Ritorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Answers whether any open transit rows point to the given order key, using a connection it
    ''' opens and closes itself.
    ''' </summary>
    Public Function CotrollaPresenzaRigheInTransitoDaChiaveOrdine(ChiavOrdine As Integer, TipoOrdine As TelnoVan.TelnoVan.TipoOrdine) As Boolean
        Dim DBData As New OdbcConnection


        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Nothing as the transaction makes the full overload build the command without
            ' enlisting it.
            Dim Ritorno As Boolean = CotrollaPresenzaRigheInTransitoDaChiaveOrdine(DBData, Nothing, ChiavOrdine, TipoOrdine)

            DBData.Close()

            Return Ritorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' For callers that hold an open connection but no transaction; the connection stays open
    ''' afterwards.
    ''' </summary>
    Public Function CotrollaPresenzaRigheInTransitoDaChiaveOrdine(ByRef DBdata As OdbcConnection, ChiavOrdine As Integer, TipoOrdine As TelnoVan.TelnoVan.TipoOrdine) As Boolean
        Try
            Return CotrollaPresenzaRigheInTransitoDaChiaveOrdine(DBdata, Nothing, ChiavOrdine, TipoOrdine)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' This is the overload the others delegate to. It counts transit rows for one order key,
    ''' limited to the current company and to rows whose STATO is blank.
    ''' </summary>
    Public Function CotrollaPresenzaRigheInTransitoDaChiaveOrdine(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ChiavOrdine As Integer, TipoOrdine As TelnoVan.TelnoVan.TipoOrdine) As Boolean
        Try
            Dim Ritorno As Boolean = False

            ' Rows with a NULL or empty DITTA match every company, and only rows with a NULL or
            ' empty STATO are counted, so a row with any STATO value is ignored.
            Dim StrQ As String = "SELECT COUNT(*) FROM dt_ddtfor_tran WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            StrQ &= " AND CHIAVEORDINE = ?"

            ' Only Acquisto ('A') and ContoLavoro ('C') add a TIPOORDINE filter; any other
            ' TipoOrdine value counts rows of every type.
            Select Case TipoOrdine
                Case TelnoVan.TelnoVan.TipoOrdine.Acquisto
                    StrQ &= " AND TIPOORDINE = 'A' "

                Case TelnoVan.TelnoVan.TipoOrdine.ContoLavoro
                    StrQ &= " AND TIPOORDINE = 'C' "

            End Select

            Dim Comando As OdbcCommand
            ' When the connection has a pending transaction, ADO.NET refuses to run a command that
            ' is not bound to it, so the transaction is passed through whenever one is supplied.
            If DBDataTran Is Nothing Then
                Comando = New OdbcCommand(StrQ, DBdata)
            Else
                Comando = New OdbcCommand(StrQ, DBdata, DBDataTran)
            End If
            ' ODBC binds "?" markers by position, not by name, so these parameters must be added
            ' in the same order as the markers: DITTA first, then the key. Appending "" turns a
            ' Nothing company code into an empty string.
            Comando.Parameters.AddWithValue("@Ditta", Login.Azienda & "")
            Comando.Parameters.AddWithValue("@ChiaveOrdine", ChiavOrdine)

            Dim Rit As Object = Comando.ExecuteScalar
            If Not Rit Is Nothing AndAlso Not Rit Is DBNull.Value AndAlso Int32.Parse(Rit) > 0 Then Ritorno = True

            Return Ritorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function


    ''' <summary>
    ''' Same check as the order-key version, but matched on CHIAVERIGAORDINE, so it answers for a
    ''' single order line.
    ''' </summary>
    Public Function CotrollaPresenzaRigheInTransitoDaChiaveRigaOrdine(ChiavRigaOrdine As Integer, TipoOrdine As TelnoVan.TelnoVan.TipoOrdine) As Boolean
        Dim DBData As New OdbcConnection


        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Ritorno As Boolean = CotrollaPresenzaRigheInTransitoDaChiaveRigaOrdine(DBData, Nothing, ChiavRigaOrdine, TipoOrdine)

            DBData.Close()

            Return Ritorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' For callers that hold an open connection but no transaction; it delegates with Nothing as
    ''' the transaction.
    ''' </summary>
    Public Function CotrollaPresenzaRigheInTransitoDaChiaveRigaOrdine(ByRef DBdata As OdbcConnection, ChiavRigaOrdine As Integer, TipoOrdine As TelnoVan.TelnoVan.TipoOrdine) As Boolean


        Try
            Return CotrollaPresenzaRigheInTransitoDaChiaveRigaOrdine(DBdata, Nothing, ChiavRigaOrdine, TipoOrdine)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Builds the same query as the order-key overload, with CHIAVERIGAORDINE in place of
    ''' CHIAVEORDINE. The same DITTA, STATO and TIPOORDINE rules apply, and parameters are bound by
    ''' position.
    ''' </summary>
    Public Function CotrollaPresenzaRigheInTransitoDaChiaveRigaOrdine(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ChiavRigaOrdine As Integer, TipoOrdine As TelnoVan.TelnoVan.TipoOrdine) As Boolean
        Try
            Dim Ritorno As Boolean = False

            Dim StrQ As String = "SELECT COUNT(*) FROM dt_ddtfor_tran WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            StrQ &= " AND CHIAVERIGAORDINE = ?"

            Select Case TipoOrdine
                Case TelnoVan.TelnoVan.TipoOrdine.Acquisto
                    StrQ &= " AND TIPOORDINE = 'A' "

                Case TelnoVan.TelnoVan.TipoOrdine.ContoLavoro
                    StrQ &= " AND TIPOORDINE = 'C' "

            End Select

            Dim Comando As OdbcCommand
            If DBDataTran Is Nothing Then
                Comando = New OdbcCommand(StrQ, DBdata)
            Else
                Comando = New OdbcCommand(StrQ, DBdata, DBDataTran)
            End If
            Comando.Parameters.AddWithValue("@Ditta", Login.Azienda & "")
            Comando.Parameters.AddWithValue("@ChiaveRigaOrdine", ChiavRigaOrdine)

            Dim Rit As Object = Comando.ExecuteScalar
            If Not Rit Is Nothing AndAlso Not Rit Is DBNull.Value AndAlso Int32.Parse(Rit) > 0 Then Ritorno = True

            Return Ritorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Copies the row at the enumerator's current position, so the caller must already have called
    ''' MoveNext and received True. Only DATACREAZIONE is checked for DBNull before assignment; the
    ''' other columns are assigned as read. Any exception during mapping is logged and Nothing is
    ''' returned in place of a partly filled header.
    ''' </summary>
    Private Function RiempiStrutturaTestataDDTFornitore(RigheDati As IEnumerator) As TestataDDTFornitore
        Try
            Dim Struttura As New TestataDDTFornitore

            Struttura.Chiave = RigheDati.Current("CHIAVE")
            Struttura.NumeroDDT = RigheDati.Current("NUMERODDT")
            Struttura.DataDDT = RigheDati.Current("DATADDT")
            Struttura.Fornitore = RigheDati.Current("CODICEFORNITORE")
            Struttura.Causale = RigheDati.Current("CAUSALE")
            Struttura.MagazzinoOrigine = RigheDati.Current("MAGAZZINOORIGINE")
            Struttura.MagazzinoDestinazione = RigheDati.Current("MAGAZZINODESTINAZIONE")

            If Not RigheDati.Current("DATACREAZIONE") Is DBNull.Value Then Struttura.DataCreazione = RigheDati.Current("DATACREAZIONE")

            Struttura.Totale = RigheDati.Current("TOTALE")
            ' Appending "" lets a NULL RIFERIMENTI become an empty string.
            Struttura.Riferimenti = RigheDati.Current("RIFERIMENTI") & ""
            Struttura.Stampato = False
            ' STAMPATO stays False when it is blank or NULL; otherwise Boolean.Parse must read it,
            ' for example "True" gives True, and text it cannot parse raises an exception and the
            ' whole mapping returns Nothing.
            If (RigheDati.Current("STAMPATO") & "").trim <> "" Then Struttura.Stampato = Boolean.Parse(RigheDati.Current("STAMPATO") & "")

            ' Maps the one-letter code N, P or C after trimming and upper-casing, so " p" gives
            ' Parziale. Any other code leaves the field at its default.
            Select Case (RigheDati.Current("AVANZAMENTOFATTURAZIONE") & "").ToString.Trim.ToUpper
                Case "N"
                    Struttura.AvanzamentoFatturazione = AvanzamentoDDTFornitore.NonIniziata
                Case "P"
                    Struttura.AvanzamentoFatturazione = AvanzamentoDDTFornitore.Parziale
                Case "C"
                    Struttura.AvanzamentoFatturazione = AvanzamentoDDTFornitore.Completata
            End Select
            Struttura.TotaleFatturato = RigheDati.Current("TOTALEFATTURATO")

            Struttura.RiferimentiCommesse = RigheDati.Current("RIFERIMENTICOMMESSE")
            Struttura.Triangolazione = RigheDati.Current("TRIANGOLAZIONE")
            Struttura.ChiaveOrdineTriangolazione = RigheDati.Current("CHIAVEORDINETRIANGOLAZIONE")

            ' Adds a fourth code, T (RigheInTransito), to the N, P and C codes used above; unknown
            ' codes again leave the default.
            Select Case (RigheDati.Current("AVANZAMENTOORDINETRIANGOLAZIONE") & "").ToString.Trim.ToUpper
                Case "N"
                    Struttura.AvanzamentoOrdineTriangolazione = FunzioniOrdiniContoLavoro.AvanzamentoOrdineContoLavoro.NonIniziata
                Case "P"
                    Struttura.AvanzamentoOrdineTriangolazione = FunzioniOrdiniContoLavoro.AvanzamentoOrdineContoLavoro.Parziale
                Case "C"
                    Struttura.AvanzamentoOrdineTriangolazione = FunzioniOrdiniContoLavoro.AvanzamentoOrdineContoLavoro.Completata
                Case "T"
                    Struttura.AvanzamentoOrdineTriangolazione = FunzioniOrdiniContoLavoro.AvanzamentoOrdineContoLavoro.RigheInTransito
            End Select

            Struttura.CodiceFornitoreTriangolazione = RigheDati.Current("CODICEFORNITORETRIANGOLAZIONE")
            Struttura.DataMovimenti = RigheDati.Current("DATAMOVIMENTI")
            Struttura.RiferimentiNumeroOrdiniContoLavoro = RigheDati.Current("RIFERIMENTINUMEROORDINICONTOLAVORO")
            Struttura.RiferimentiNumeroOrdiniAcquisto = RigheDati.Current("RIFERIMENTINUMEROORDINIACQUISTO")

            ' CDbl and CStr convert explicitly, so a value that cannot be converted makes the
            ' mapping return Nothing.
            Struttura.TotaleAMagazzino = CDbl(RigheDati.Current("TOTALEAMAGAZZINO"))
            Struttura.ModalitaPagamento = CStr(RigheDati.Current("MODALITAPAGAMENTO"))

            Struttura.UtenteCreazione = CStr(RigheDati.Current("UTENTECREAZIONE"))

            Struttura.Cig = RigheDati.Current("CIG")
            Struttura.Cup = RigheDati.Current("CUP")
            Struttura.DataArrivo = RigheDati.Current("DATAARRIVO")
            Struttura.DataArrivoEffettivo = RigheDati.Current("DATAARRIVOEFFETTIVO")
            Struttura.NotaSpedizione = RigheDati.Current("NOTASPEDIZIONE")
            Struttura.MaterialeInEntrata = RigheDati.Current("MATERIALEINENTRATA")
            Struttura.modCons = RigheDati.Current("MODCONS")
            Struttura.modSped = RigheDati.Current("MODSPED")
            Struttura.magaArrivoMerce = RigheDati.Current("MAGAARRIVOMERCE")
            Struttura.ChiaveListaMagaOri = RigheDati.Current("CHIAVELISTAMAGAORI")
            Struttura.NonFattForzato = RigheDati.Current("NONFATTFORZATO")
            Struttura.DataAccettazione = RigheDati.Current("DATAACCETTAZIONE")
            Struttura.MagaAccettazione = RigheDati.Current("MAGAACCETTAZIONE")

            Struttura.AvanzamentoPrelievo = RigheDati.Current("AVANZPRELIEVO")

            Struttura.NumeroSpedizione = RigheDati.Current("NUMEROSPEDIZIONE")
            Struttura.IdTrasporto = RigheDati.Current("IDTRASPORTO")
            Struttura.Colli = RigheDati.Current("COLLI")
            Struttura.Pallet = RigheDati.Current("PALLET")
            Struttura.ColliSfusi = RigheDati.Current("COLLISFUSI")

            Struttura.StatoSegnalazioneConfronto = RigheDati.Current("STATOSEGNCONFR")

            Return Struttura

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Loads one header by key using a connection it opens and closes itself.
    ''' </summary>
    Public Function RecuperaTestataDDTFornitore(Chiave As Integer) As TestataDDTFornitore
        Dim DBData As New OdbcConnection


        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Ritorno As TestataDDTFornitore = RecuperaTestataDDTFornitore(DBData, Nothing, Chiave)

            DBData.Close()

            Return Ritorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' For callers with an open connection and no transaction.
    ''' </summary>
    Public Function RecuperaTestataDDTFornitore(ByRef DBdata As OdbcConnection, Chiave As Integer) As TestataDDTFornitore
        Try
            Return RecuperaTestataDDTFornitore(DBdata, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Returns an empty TestataDDTFornitore, not Nothing, when no row matches. If several rows
    ''' match, the last one mapped wins. If mapping fails, the result is Nothing.
    ''' </summary>
    Public Function RecuperaTestataDDTFornitore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer) As TestataDDTFornitore
        Try
            Dim Ritorno As New TestataDDTFornitore

            ' Unlike the transit counts, DITTA must equal the current company exactly, so rows
            ' with an empty DITTA are not returned.
            Dim StrQ As String = "SELECT * FROM dt_ddtfor_head WHERE DITTA=? AND CHIAVE=?"
            Dim QCom As OdbcCommand
            If DBdataTran Is Nothing Then
                QCom = New OdbcCommand(StrQ, DBdata)
            Else
                QCom = New OdbcCommand(StrQ, DBdata, DBdataTran)
            End If
            QCom.Parameters.AddWithValue("@Ditta", Login.Azienda & "")
            QCom.Parameters.AddWithValue("@Chiave", Chiave)
            Dim DAdapter As New OdbcDataAdapter(QCom)
            Dim DTable As New DataTable

            DAdapter.Fill(DTable)

            ' Each row overwrites Ritorno, which is why only the final row survives.
            Dim RigheDati As IEnumerator = DTable.Rows.GetEnumerator
            While RigheDati.MoveNext
                Ritorno = RiempiStrutturaTestataDDTFornitore(RigheDati)
            End While

            Return Ritorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Finds a header by DDT number, integer-encoded date and supplier code, using its own
    ''' connection and no transaction.
    ''' </summary>
    Public Function RecuperaTestataDDTFornitoreDaNumDataDDT(NumDDT As String, DataDDT As Integer, CodFornitore As String) As TestataDDTFornitore
        Dim DBData As New OdbcConnection


        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Ritorno As TestataDDTFornitore = RecuperaTestataDDTFornitoreDaNumDataDDT(DBData, Nothing, NumDDT, DataDDT, CodFornitore)

            DBData.Close()

            Return Ritorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function


End Class
