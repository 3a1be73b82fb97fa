' Works out the discounted price of an in-transit sales order row through a chain of overloads,
' each narrowing the input until the last one does the arithmetic. A row key alone opens its own
' connection, and a connection alone passes no transaction. A connection plus optional transaction
' loads the row, the row is unpacked into its price, nine discounts and gift flag, and the price
' list logic applies them. Every overload logs exceptions with the current user, and on failure
' yields 0.
Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniVendita


#Region "Metodi Pubblici"
    ''' <summary>
    ''' Restituisce il prezzo scontato della riga ordine in transito specificata
    ''' </summary>
    Public Function CalcolaPrezzoScontatoRigaOrdineInTransito(ChiaveRigaOrdineInTransito As Integer) As Decimal
        'Dichiarazioni
        Dim DBVenditePersonalizzato As New OdbcConnection




        ' The connection created above belongs to this overload only, so the Finally block closes
        ' it even when loading or pricing fails.
        Try

            DBVenditePersonalizzato.ConnectionString = Login.DBAziendaString
            DBVenditePersonalizzato.Open()

            ' Nothing as the transaction means the row is read outside any transaction.
            Dim QtaMagazzino As Decimal = CalcolaPrezzoScontatoRigaOrdineInTransito(DBVenditePersonalizzato, Nothing, ChiaveRigaOrdineInTransito)

            ' Closed here on success, so the State check in Finally finds it already closed.
            DBVenditePersonalizzato.Close()
            Return QtaMagazzino


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            'Chiudo la connessione
            If DBVenditePersonalizzato.State Then DBVenditePersonalizzato.Close()

        End Try
    End Function

    ''' <summary>
    ''' Restituisce il prezzo scontato della riga ordine in transito specificata
    ''' </summary>
    Public Function CalcolaPrezzoScontatoRigaOrdineInTransito(ByRef DBdata As OdbcConnection, ChiaveRigaOrdineInTransito As Integer) As Decimal

        ' Callers supplying their own connection keep ownership of it; this overload never opens
        ' or closes it.
        Try

            Return CalcolaPrezzoScontatoRigaOrdineInTransito(DBdata, Nothing, ChiaveRigaOrdineInTransito)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Function

    ''' <summary>
    ''' Restituisce il prezzo scontato della riga ordine in transito specificata
    ''' </summary>
    Public Function CalcolaPrezzoScontatoRigaOrdineInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveRigaOrdineInTransito As Integer) As Decimal
        Try

            ' When a transaction is given, the row is read through it, so the caller's connection
            ' and transaction are used together.
            Dim RigaOrdine As RigaOrdineInTransito = RecuperaRigaOrdineVenditaInTransito(DBdata, DBdataTran, ChiaveRigaOrdineInTransito, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            Return CalcolaPrezzoScontatoRigaOrdineInTransito(RigaOrdine)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Function

    ''' <summary>
    ''' Restituisce il prezzo scontato della riga ordine in transito specificata
    ''' </summary>
    Public Function CalcolaPrezzoScontatoRigaOrdineInTransito(RigaOrdine As RigaOrdineInTransito) As Decimal
        Try

            ' Fields are passed positionally, so Sconto1 to Sconto9 must stay in this order to
            ' match the price parameters.
            Return CalcolaPrezzoScontatoRigaOrdineInTransito(RigaOrdine.Prezzo, RigaOrdine.Sconto1, RigaOrdine.Sconto2, RigaOrdine.Sconto3, RigaOrdine.Sconto4, RigaOrdine.Sconto5, RigaOrdine.Sconto6, RigaOrdine.Sconto7, RigaOrdine.Sconto8, RigaOrdine.Sconto9, RigaOrdine.Omaggio)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Restituisce il prezzo scontato della riga ordine in transito specificata
    ''' </summary>
    Public Function CalcolaPrezzoScontatoRigaOrdineInTransito(Prezzo As Decimal, Sconto1 As Decimal, Sconto2 As Decimal, Sconto3 As Decimal, Sconto4 As Decimal, Sconto5 As Decimal, Sconto6 As Decimal, Sconto7 As Decimal, Sconto8 As Decimal, Sconto9 As Decimal, omaggio As Boolean) As Decimal
        Try
            ' A gift row costs 0 whatever its price and discounts, and the price list logic is
            ' skipped.
            If omaggio Then Return 0

            ' A fresh FunzioniListini is built from the current login on every call.
            Dim FunzListino As New FunzioniListini(Login)
            Return FunzListino.CalcolaPrezzoScontatoListino(Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function
#End Region 'Metodi Pubblici

End Class
