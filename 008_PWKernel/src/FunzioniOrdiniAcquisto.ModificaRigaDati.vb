' Updates, recalculates and flags rows of dt_ordacq_rows, the purchase order row table, and
' deletes them through an overload that takes a connection and transaction. Each public operation
' comes in two forms: one opens its own connection on Login.DBAziendaString, starts a transaction
' and calls the other, committing on success and rolling back on failure. The inner forms run one
' UPDATE on the caller's connection and transaction, log any exception via Utility.LogRecord and
' return False instead of throwing. Neither the inner forms nor the row edit commit or roll back,
' so the caller decides the fate of the work.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniAcquisto

#Region "Modifica Riga Ordine Acquisto"


    ''' <summary>
    ''' Rewrites every editable column of one row, found by ChiaveRiga, and stamps it with the
    ''' current user, program and timestamp. Numeric values go into the SQL text as literals, while
    ''' strings are passed through Utility.ValidateString first.
    ''' </summary>
    Private Function ModificaRigaOrdineAcquisto_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, ByVal DataConsegnaRichiesta As Integer,
                                                    ByVal DataConsegnaConfermata As Integer, ByVal Magazzino As String, ByVal Quantita As Decimal, ByVal UnitaMisura As String, ByVal Prezzo As Decimal,
                                                    ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal,
                                                    ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal,
                                                    ByVal ConfermaPrz As TelnoVan.TelnoVan.StatoConfermaPrezzo, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, ByVal DescProdotto As String, ByVal VoceDiCosto As String,
                                                    ByVal CodiceIVA As String, ByVal CentroDiCosto As String, ByVal Kkit As Integer, ByVal PrezzoScontato As Decimal) As Boolean

        Try
            Dim DataAppr As Integer
            Dim Stringa As String

            ' DATAAPPR takes the confirmed delivery date, falls back to the requested one, and
            ' stays 0 when both are 0. For example, confirmed 0 and requested nonzero stores the
            ' requested date.
            If DataConsegnaConfermata <> 0 Then
                DataAppr = DataConsegnaConfermata

            ElseIf DataConsegnaRichiesta <> 0 Then
                DataAppr = DataConsegnaRichiesta

            End If

            ' Rows of type iAbbuono or iSconto are always saved with quantity 1, whatever the
            ' caller passed.
            If TipoRiga = TipoRigaCicloAttivo.iAbbuono OrElse TipoRiga = TipoRigaCicloAttivo.iSconto Then
                Quantita = 1

            End If

            Stringa = "UPDATE dt_ordacq_rows"
            Stringa += " SET PWDATA=CURRENT_TIMESTAMP,"
            ' ODBC binds "?" placeholders by position, so these two must match the order in which
            ' the parameters are added below.
            Stringa += " PWUTENTE=?,"
            Stringa += " PWPROGRAMMA=?,"
            Stringa += " DATACONSEGNARICHIESTA=" & DataConsegnaRichiesta & ","
            Stringa += " DATACONSEGNACONFERMATA=" & DataConsegnaConfermata & ","
            ' Rounds to six decimals and turns a comma separator from the current culture into a
            ' dot for the SQL literal. For example, 12.3456789 becomes "12,345679" in a comma
            ' culture and is written as 12.345679.
            Stringa += " QUANTITA=" & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            ' Appending "" turns a Nothing argument into an empty string before validation.
            ' DescProdotto, VoceDiCosto, CentroDiCosto and CodiceIVA below are passed without this
            ' step.
            Stringa += " MAGAZZINO='" & Utility.ValidateString(Magazzino & "", MatchType.Stringa_Generico) & "',"
            Stringa += " UM='" & Utility.ValidateString(UnitaMisura & "", MatchType.Stringa_Generico) & "',"
            Stringa += " PREZZO=" & Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
            Stringa += " SCONTO1=" & Math.Round(Sconto1, 6).ToString.Replace(",", ".") & ","
            Stringa += " SCONTO2=" & Math.Round(Sconto2, 6).ToString.Replace(",", ".") & ","
            Stringa += " SCONTO3=" & Math.Round(Sconto3, 6).ToString.Replace(",", ".") & ","
            Stringa += " SCONTO4=" & Math.Round(Sconto4, 6).ToString.Replace(",", ".") & ","
            Stringa += " SCONTO5=" & Math.Round(Sconto5, 6).ToString.Replace(",", ".") & ","
            Stringa += " SCONTO6=" & Math.Round(Sconto6, 6).ToString.Replace(",", ".") & ","
            Stringa += " SCONTO7=" & Math.Round(Sconto7, 6).ToString.Replace(",", ".") & ","
            Stringa += " SCONTO8=" & Math.Round(Sconto8, 6).ToString.Replace(",", ".") & ","
            Stringa += " SCONTO9=" & Math.Round(Sconto9, 6).ToString.Replace(",", ".") & ","
            Stringa += " PREZZODADEFINIRE=" & ConfermaPrz & ","
            Stringa += " RIFERIMENTI='" & Utility.ValidateString(Riferimenti & "", MatchType.Stringa_Generico) & "',"
            Stringa += " DATARIFERIMENTI=" & DataRiferimenti & ","
            Stringa += " DATAAPPR=" & DataAppr & ","
            Stringa += " DESCPRODOTTO='" & Utility.ValidateString(DescProdotto, MatchType.Stringa_Generico) & "',"
            Stringa += " VOCEDICOSTO='" & Utility.ValidateString(VoceDiCosto, MatchType.Stringa_Generico) & "',"
            Stringa += " CENTRODICOSTO='" & Utility.ValidateString(CentroDiCosto, MatchType.Stringa_Generico) & "',"
            Stringa += " CODICEIVA='" & Utility.ValidateString(CodiceIVA, MatchType.Stringa_Generico) & "',"
            Stringa += " KKIT=" & Kkit & ","
            Stringa += " PREZZOSCONTATO=" & Math.Round(PrezzoScontato, 6).ToString.Replace(",", ".")
            Stringa += " WHERE CHIAVE=" & ChiaveRiga

            Dim Comando As New OdbcCommand(Stringa, DBdata, DBdataTran)
            ' The parameter names are ignored by ODBC, so only this order counts: user first, then
            ' program.
            Comando.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            Comando.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")

            ' Exactly one row must change. A missing key (0 rows) or any other count raises an
            ' exception, which is logged and turns into a False return.
            If Comando.ExecuteNonQuery() <> 1 Then
                Throw New Exception("er_ModificaRigaOrdineAcquisto")

            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Standalone form: opens its own connection and transaction around the overload below, so the
    ''' recalculation commits or rolls back as one unit.
    ''' </summary>
    Public Function RicalcolaValutaAziendaRigaOrdine(ByVal ChiaveRiga As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Transazione = DBdata.BeginTransaction()

            If RicalcolaValutaAziendaRigaOrdine(DBdata, Transazione, ChiaveRiga) = False Then
                Throw New Exception("er_RicalcolaValutaAziendaRigaOrdine")

            End If

            Transazione.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            ' Transazione stays Nothing if Open or BeginTransaction failed, so a rollback is only
            ' tried once a transaction exists.
            If Transazione IsNot Nothing Then
                Transazione.Rollback()

            End If

            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally
            ' Closes the connection on every path that left it open, including failures before or
            ' during the commit.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()

            End If

        End Try
    End Function
    ''' <summary>
    ''' Stores in PREZZOSCONTATOVA the row's discounted price expressed in the company currency,
    ''' reading the row inside the same transaction so that changes not yet committed are seen.
    ''' </summary>
    Public Function RicalcolaValutaAziendaRigaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer) As Boolean
        Try
            Dim RigaOAcq As RigaOrdineAcquisto = RecuperaRigaOrdineAcquisto(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            ' A key of 0 or less is taken to mean the row was not found.
            If RigaOAcq.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaOrdineAcquisto_" & ChiaveRiga)

            End If

            Dim TotaleAziendaRiga As Decimal = RigaOAcq.PrezzoScontato
            Dim xRatio As Decimal = 0

            ' When the row currency equals Login.ValutaAzienda, the discounted price is copied
            ' unchanged. Otherwise it is converted with today's date formatted as yyyyMMdd.
            If RigaOAcq.Valuta <> Login.ValutaAzienda Then
                TotaleAziendaRiga = Utility.CambioValuta(DBdata, DBdataTran, Login.ValutaAzienda, RigaOAcq.Valuta, Date.Today.ToString("yyyyMMdd"), RigaOAcq.PrezzoScontato, xRatio)

            End If

            Dim Stringa As String

            Stringa = "UPDATE dt_ordacq_rows SET PREZZOSCONTATOVA=" & Math.Round(TotaleAziendaRiga, 6).ToString.Replace(",", ".") & " WHERE CHIAVE=" & ChiaveRiga
            Dim Comando As OdbcCommand

            ' Unlike the other inner methods, this one also works without a transaction.
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(Stringa, DBdata)

            Else
                Comando = New OdbcCommand(Stringa, DBdata, DBdataTran)

            End If

            ' Fails when no row was updated. More than one updated row is still accepted here.
            If Comando.ExecuteNonQuery() <= 0 Then
                Throw New Exception("er_RicalcolavalutaAziendaRigaOrdine_" & ChiaveRiga)

            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and transaction, then marks the labels of one purchase order row as
    ''' printed through the overload below.
    ''' </summary>
    Public Function SettaEtichetteStampateRigheOrdAcq(ByVal KRigaOrdAcq As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Transazione = DBdata.BeginTransaction()

            If SettaEtichetteStampateRigheOrdAcq(DBdata, Transazione, KRigaOrdAcq) = False Then
                Throw New Exception("er_SettaEtichetteStampateRigheOrdAcq")

            End If

            Transazione.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If Transazione IsNot Nothing Then
                Transazione.Rollback()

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
    ''' Sets ETICHETTESTAMPATE to 1. Running it again on a row that is already flagged still counts
    ''' as success, because the row still matches.
    ''' </summary>
    Public Function SettaEtichetteStampateRigheOrdAcq(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KRigaOrdAcq As Integer) As Boolean
        Try
            Dim Stringa As String = "UPDATE dt_ordacq_rows SET ETICHETTESTAMPATE=1 WHERE CHIAVE=" & KRigaOrdAcq

            Dim Comando As New OdbcCommand(Stringa, DBdata, DBdataTran)

            ' Only an unknown key, which updates 0 rows, is treated as a failure.
            If Comando.ExecuteNonQuery() <= 0 Then
                Throw New Exception("er_SettaEtichetteStampateRigheOrdAcq_" & KRigaOrdAcq)

            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try
    End Function

    ''' <summary>
    ''' Transactional wrapper for deleting one row. AggiornaTestataOrdine and
    ''' ListaKTicketPerNotifiche are handed unchanged to the overload, and because the list is ByRef
    ''' the caller sees whatever that overload puts in it.
    ''' </summary>
    Public Function EliminaRigaOrdineAcquisto(ByVal ChiaveRiga As Integer, ByVal AggiornaTestataOrdine As Boolean,
                                              ByRef ListaKTicketPerNotifiche As ArrayList) As Boolean
        Dim DBdata As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Transazione = DBdata.BeginTransaction()

            ' If the overload returns False, the exception raised here rolls back everything it
            ' did in this transaction.
            If EliminaRigaOrdineAcquisto(DBdata, Transazione, ChiaveRiga, AggiornaTestataOrdine, ListaKTicketPerNotifiche) = False Then
                Throw New Exception("er_EliminaRigaOrdineAcquisto")

            End If

            Transazione.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If Transazione IsNot Nothing Then
                Transazione.Rollback()

            End If

            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()

            End If

        End Try
    End Function

#End Region


End Class
