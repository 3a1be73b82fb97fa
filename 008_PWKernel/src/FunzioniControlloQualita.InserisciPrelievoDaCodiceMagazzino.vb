' Resolves a warehouse code into a warehouse record, then hands the withdrawal insertion to the
' overload that takes that record, passing every other argument through unchanged. The read
' connection serves the warehouse lookup, while both connections and the transaction go on to the
' delegate. Any validation error or exception from the lookup or delegate is logged with the
' current user and becomes a return value of -1, so callers check the result instead of catching.
Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniControlloQualita

    ''' <summary>
    ''' Gestisce il prelievo di un lotto da una lavorazione
    ''' </summary>
    ''' <param name="CodiceProdotto">Prodotto da prelevare</param>
    ''' <param name="Magazzino">Codice del magazzino dove svolgere il prelievo</param>
    Public Function InserisciPrelievo(ByRef DBdataRead As OdbcConnection,
                                      ByRef DBdata As OdbcConnection,
                                      ByRef DBdataTran As OdbcTransaction,
                                      ByVal TipoDestinazione As TipoDestinazionePrelievo,
                                      ByVal ChiaveDestinazione As Integer,
                                      ByVal UsaLottoFittizio As Boolean,
                                      ByVal ChiaveLottoPrelievo As Integer,
                                      ByVal CodiceProdotto As String,
                                      ByVal Quantita As Decimal,
                                      ByVal DataPrelievo As Integer,
                                      ByVal Magazzino As String,
                                      ByVal ChiavePrelievoOrigine As Integer,
                                      ByVal ChiaveCollegamentoMovimenti As Integer,
                                      ByVal ChiaveRiferimentoDestinazione As Integer) As Integer

        Try
            Dim NS As New FunzioniMagazzino(Login)

            ' A missing or whitespace-only code is rejected before any database lookup; for
            ' example "  " trims to empty and throws er_Magazzino.
            If (Magazzino Is Nothing OrElse Magazzino.Trim = "") Then
                Throw New Exception("er_Magazzino")
            End If

            Dim objMaga As FunzioniMagazzino.Magazzino = NS.RecuperaInformazioniMazzino(DBdataRead, Magazzino)

            ' The lookup counts as successful only when the returned Codice is non-empty; the
            ' message appends the requested code so the log shows which one failed.
            If (objMaga.Codice Is Nothing OrElse objMaga.Codice.Trim() = "") Then
                Throw New Exception("er_objMaga_" & Magazzino)
            End If

            Dim kDocPrelievo As Integer = InserisciPrelievo(DBdataRead, DBdata, DBdataTran, TipoDestinazione, ChiaveDestinazione, UsaLottoFittizio, ChiaveLottoPrelievo, _
                                                                    CodiceProdotto, Quantita, DataPrelievo, objMaga, ChiavePrelievoOrigine, ChiaveCollegamentoMovimenti, _
                                                                    ChiaveRiferimentoDestinazione)

            ' A zero or negative key from the delegate is also treated as failure, so this
            ' function returns either a positive key or -1.
            If (kDocPrelievo <= 0) Then
                Throw New Exception("er_kPrelievo")
            End If

            Return kDocPrelievo

        Catch ex As Exception
            ' All the er_ exceptions thrown above end up here.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

End Class
