' Reads, inserts and deletes sales preparation rows "in transit". They are stored in
' dt_allven_tran when linked to an order line, or in elrelin_allven_tran when ModalitaNoOrd is set
' and the row has no order yet (CHIAVEORDINE=0). Most operations come as overloads: one opens its
' own ODBC connection from Login.DBAziendaString, and for writes its own transaction that it
' commits or rolls back. It then delegates to an overload that takes the caller's connection and
' optional transaction, so several steps can share one unit of work. Errors are logged with
' Utility.LogRecord and reported as Nothing, -1 or False instead of being thrown, so every caller
' must check the returned value.
Imports System.Data.Odbc
Imports System.Web.HttpUtility
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports FileManager.GestioneFile
Imports Siberix.ReportWriter

Partial Public Class FunzioniAllestimentiVendita

#Region " righe allestimento"
    ''' <summary>
    ''' Restituisce la lista delle righe allestimento in transito partendo da una lista di chvaire delle righe separate da virgola
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione con il database</param>
    ''' <param name="ListaChiavi">lista delle chiavi separate da virgola</param>
    ''' <param name="ModalitaNoOrd">True se la ricerca avviene sulle righe no order</param>
    ''' <returns>ArrayList rappresentate la lista delle righe allestimento</returns>
    Public Function RecuperaRigheAllestimentoInTransitoDaChiaviRighe(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ListaChiavi As String, ByVal ModalitaNoOrd As Boolean) As ArrayList
        ' Any exception, including CInt failing on a non-numeric key, discards the whole list: it
        ' is logged and Nothing is returned, never a partial list.
        Try
            Dim RigheAllestimento As New ArrayList

            ' An empty key string yields an empty ArrayList rather than Nothing, so callers can
            ' tell "no keys" apart from a failure.
            If ListaChiavi <> "" Then
                ' Example: "12,,null,15" splits into "12", "", "null" and "15". The empty and
                ' "null" entries are skipped, so two rows are fetched, in the order the keys were
                ' given.
                For Each Chiave As String In ListaChiavi.Split(",")
                    If Chiave <> "" AndAlso Chiave <> "null" Then
                        ' Each key is fetched separately, on the caller's connection and
                        ' transaction, with ModalitaNoOrd passed through unchanged so every lookup
                        ' uses the same table mode.
                        RigheAllestimento.Add(RecuperaRigaAllestimentoInTransito(DBdata, DBdataTran, CInt(Chiave), ModalitaNoOrd))
                    End If
                Next
            End If

            Return RigheAllestimento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce la lista delle righe allestimento associat ad una riga ordine
    ''' </summary>
    ''' <param name="ChiaveRigaOrd">Chiave della riga ordine da ricercare</param>
    ''' <returns>ArrayList rappresentate la lista delle righe allestimento</returns>
    Public Function RecuperaRigheAllestimentoInTransitoDaChiaveRigaOrdine(ByVal ChiaveRigaOrd As Integer) As ArrayList
        ' The connection is created outside Try so that Finally can still close it when Open or
        ' the query fails.
        Dim DbData As New Odbc.OdbcConnection
        Try
            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()

            ' Delegates to the two-argument overload on the freshly opened connection, with no
            ' transaction involved.
            Dim RigheAllestimento As ArrayList = RecuperaRigheAllestimentoInTransitoDaChiaveRigaOrdine(DbData, ChiaveRigaOrd)

            ' Closes explicitly on success. Finally repeats the check because an exception skips
            ' this line.
            DbData.Close()

            Return RigheAllestimento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing signals failure, distinct from an empty list, which means the order line has
            ' no preparation rows.
            Return Nothing
        Finally
            ' State is a ConnectionState enum, and Closed is zero, so this condition is True for
            ' any state other than Closed.
            If DbData.State Then DbData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Restituisce la lista delle righe allestimento associat ad una riga ordine
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="ChiaveRigaOrd">Chiave della riga ordine da ricercare</param>
    ''' <returns>ArrayList rappresentate la lista delle righe allestimento</returns>
    Public Function RecuperaRigheAllestimentoInTransitoDaChiaveRigaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveRigaOrd As Integer) As ArrayList
        Try
            ' Passing Nothing as the transaction makes the three-argument overload build its
            ' command without enlisting it in a transaction.
            Return RecuperaRigheAllestimentoInTransitoDaChiaveRigaOrdine(DBdata, Nothing, ChiaveRigaOrd)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Restituisce la lista delle righe allestimento associat ad una riga ordine
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione con il database</param>
    ''' <param name="ChiaveRigaOrd">Chiave della riga ordine da ricercare</param>
    ''' <returns>ArrayList rappresentate la lista delle righe allestimento</returns>
    Public Function RecuperaRigheAllestimentoInTransitoDaChiaveRigaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRigaOrd As Integer) As ArrayList
        Try
            Dim RigheAllestimento As New ArrayList
            Dim StrSQL As String

            ' Filters on the current company (Login.Azienda) and the order-line key. SELECT * is
            ' needed because RiempiStrutturaRigaAllestimentoInTranisto maps the full row into the
            ' structure.
            StrSQL = "SELECT * FROM dt_allven_tran WHERE DITTA='" & Login.Azienda & "' AND CHIAVERIGAORDINE=" & ChiaveRigaOrd
            ' Sorts by PROMOZIONE descending, then DISTINTABASE descending, then CODICEARTICOLO,
            ' so the returned list has a stable, repeatable order.
            StrSQL &= " ORDER BY PROMOZIONE DESC,DISTINTABASE DESC,CODICEARTICOLO"

            Dim cmd As Odbc.OdbcCommand = Nothing
            ' In ADO.NET, a command run on a connection with a pending local transaction must be
            ' given that transaction, otherwise execution fails. The command is therefore bound
            ' only when a transaction was supplied.
            If DBdataTran IsNot Nothing Then
                cmd = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
            Else
                cmd = New Odbc.OdbcCommand(StrSQL, DBdata)
            End If
            Dim da As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable

            da.Fill(dt)

            ' Each DataRow becomes one structure. A result with no rows returns an empty
            ' ArrayList.
            For Each row As DataRow In dt.Rows
                RigheAllestimento.Add(RiempiStrutturaRigaAllestimentoInTranisto(row))
            Next

            Return RigheAllestimento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing distinguishes a query failure from an order line with no rows.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The default Dataconsegna of 0 means no delivery-date filter. This overload opens and closes
    ''' its own connection around the real query.
    ''' </summary>
    Public Function RecuperaKeyRigheAllestimentoInTransitoNoOrd(ByVal Intestatario As String, Optional ByVal Dataconsegna As Integer = 0) As String
        Dim DbData As New Odbc.OdbcConnection
        Try
            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()

            Dim Chiave As String = RecuperaKeyRigheAllestimentoInTransitoNoOrd(DbData, Intestatario, Dataconsegna)

            DbData.Close()

            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing here covers connection or query failures. The empty string "" means the
            ' query ran but found no rows.
            Return Nothing
        Finally
            If DbData.State Then DbData.Close()
        End Try
    End Function
    ''' <summary>
    ''' recupera le key delle righe allestimento solo le righe non attribuite ad un ordine
    ''' </summary>
    Public Function RecuperaKeyRigheAllestimentoInTransitoNoOrd(ByRef DBdata As Odbc.OdbcConnection, ByVal Intestatario As String, Optional ByVal Dataconsegna As Integer = 0) As String
        Try
            ' Passes Nothing as the transaction so the command runs outside any transaction.
            Return RecuperaKeyRigheAllestimentoInTransitoNoOrd(DBdata, Nothing, Intestatario, Dataconsegna)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' recupera le key delle righe allestimento solo le righe non attribuite ad un ordine
    ''' </summary>
    Public Function RecuperaKeyRigheAllestimentoInTransitoNoOrd(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Intestatario As String, Optional ByVal Dataconsegna As Integer = 0) As String
        ' Initialised outside Try to the empty string, so a query with no matching rows returns ""
        ' rather than Nothing.
        Dim Chiave As String = ""

        Try
            Dim StrSQL As String

            ' Selects only rows not yet attached to an order (CHIAVEORDINE=0) for the given
            ' holder, which is bound through the ? placeholder.
            StrSQL = "SELECT CHIAVE FROM elrelin_allven_tran WHERE DITTA='" & Login.Azienda & "' AND ELEMENTO=? AND CHIAVEORDINE=0"
            ' The filter applies only to a positive Dataconsegna. Zero or a negative value returns
            ' rows for every requested delivery date.
            If Dataconsegna > 0 Then
                StrSQL &= " AND DATACONSEGNARICHIESTA<=" & Dataconsegna
            End If
            ' ORDINAMENTO comes first because InserisciRigaAllestimentoInTranisto_Dati assigns it
            ' as an increasing counter per ELEMENTO, so the keys come back in insertion order.
            StrSQL &= " ORDER BY ORDINAMENTO,PROMOZIONE DESC,DISTINTABASE DESC,CODICEARTICOLO"

            Dim cmd As Odbc.OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then
                cmd = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
            Else
                cmd = New Odbc.OdbcCommand(StrSQL, DBdata)
            End If
            ' ODBC placeholders are positional, so the parameter name is only a label.
            ' Concatenating with "" turns a Nothing holder into an empty string.
            cmd.Parameters.AddWithValue("ELEMENTO", Intestatario & "")
            Dim da As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable

            da.Fill(dt)

            For Each row As DataRow In dt.Rows
                ' Example: keys 7, 9 and 12 build "7,9,12,", and the trailing comma is removed
                ' next to give "7,9,12". That is the format
                ' RecuperaRigheAllestimentoInTransitoDaChiaviRighe splits.
                Chiave &= row("CHIAVE") & ","
            Next
            ' The EndsWith guard leaves the empty result untouched. TrimEnd removes every trailing
            ' comma, not just one.
            If Chiave.EndsWith(",") Then Chiave = Chiave.TrimEnd(",")

            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing on error, as opposed to the empty string returned when no rows match.
            Return Nothing
        End Try
    End Function

    Public Function InserisciRigaAllestimentoInTransito(ByVal Intestatario As String, _
                                                        ByVal ClienteFatturazione As String, _
                                                        ByVal DataConsegnaRichiesta As Integer, _
                                                        ByVal CausaleVendita As String, _
                                                        ByVal Magazzino As String, _
                                                        ByVal Valuta As String, _
                                                        ByVal TipoProdotto As String, _
                                                        ByVal TipoRiga As TipoRigaCicloAttivo, _
                                                        ByVal Prodotto As String, _
                                                        ByVal UnitaMisura As String, _
                                                        ByVal Quantita As Double, _
                                                        ByVal Prezzo As Double, _
                                                        ByVal Sconto1 As Double, _
                                                        ByVal Sconto2 As Double, _
                                                        ByVal Sconto3 As Double, _
                                                        ByVal Sconto4 As Double, _
                                                        ByVal Sconto5 As Double, _
                                                        ByVal Sconto6 As Double, _
                                                        ByVal Sconto7 As Double, _
                                                        ByVal Sconto8 As Double, _
                                                        ByVal Sconto9 As Decimal, _
                                                        ByVal ScontoNC As Decimal, _
                                                        ByVal Riferimenti As String, _
                                                        ByVal DataRiferimenti As Integer, _
                                                        ByVal ChiavePadre As String, _
                                                        ByVal CodiceIva As String, _
                                                        ByVal ChiaveOrdineVendita As String, _
                                                        ByVal ChiaveRigaOrdineVendita As String, _
                                                        ByVal Promozione As Integer, _
                                                        ByVal DistintaBase As String, _
                                                        ByVal Coupon As Integer, _
                                                        ByVal Omaggio As Boolean, _
                                                        ByVal AggiornaAvanzamentoTestataAllestimento As Boolean, _
                                                        ByVal DescProdotto As String, _
                                                        ByVal TipoConfezione As TipoConfezione, _
                                                        ByVal ModalitaNoOrd As Boolean, _
                                                        ByVal Commessa As String, _
                                                        ByVal UMVendita As String, _
                                                        ByVal QuantitaVendita As Decimal, _
                                                        ByVal PrezzoVendita As Decimal) As Integer

        ' Both objects are declared outside Try so Catch and Finally can reach them. DBdataTran
        ' stays Nothing until BeginTransaction succeeds, which guards the Rollback below.
        Dim DbData As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()

            ' Every write made by the inner overload (the row insert, the stock update and the
            ' order progress update) runs inside this single transaction.
            DBdataTran = DbData.BeginTransaction

            ' Arguments are forwarded in the same order. AggiornaAvanzamentoTestataAllestimento
            ' becomes the inner AggiornaAvanzamentoTestataOrdine parameter.
            Dim ChiaveRiga As Integer = InserisciRigaAllestimentoInTransito(DbData, DBdataTran, Intestatario, ClienteFatturazione, _
                                                                            DataConsegnaRichiesta, CausaleVendita, Magazzino, _
                                                                            Valuta, TipoProdotto, TipoRiga, Prodotto, UnitaMisura, _
                                                                            Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, _
                                                                            Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, _
                                                                            Riferimenti, DataRiferimenti, ChiavePadre, CodiceIva, _
                                                                            ChiaveOrdineVendita, ChiaveRigaOrdineVendita, _
                                                                            Promozione, DistintaBase, Coupon, Omaggio, _
                                                                            AggiornaAvanzamentoTestataAllestimento, DescProdotto, _
                                                                            TipoConfezione, ModalitaNoOrd, Commessa, _
                                                                            UMVendita, QuantitaVendita, PrezzoVendita)

            ' The inner overload reports failure as -1 without throwing. Raising an exception here
            ' sends that failure into the Catch, where the transaction is rolled back.
            If ChiaveRiga <= 0 Then Throw New Exception("er_InserisciRigaAllestimentoInTransito")

            ' The commit is reached only after every inner step has succeeded, so the row, the
            ' stock and the order progress are saved together.
            DBdataTran.Commit()

            DbData.Close()

            Return ChiaveRiga
        Catch ex As Exception
            ' Rollback undoes the partially applied insert and stock change. It is skipped when
            ' the failure happened before the transaction was started.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ' -1 is the failure value. Successful calls return the new row's CHIAVE, which is
            ' always at least 1.
            Return -1
        Finally
            If DbData.State Then DbData.Close()
        End Try
    End Function
    Public Function InserisciRigaAllestimentoInTransito(ByRef DBdata As Odbc.OdbcConnection, _
                                                        ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                        ByVal Intestatario As String, _
                                                        ByVal ClienteFatturazione As String, _
                                                        ByVal DataConsegnaRichiesta As Integer, _
                                                        ByVal CausaleVendita As String, _
                                                        ByVal Magazzino As String, _
                                                        ByVal Valuta As String, _
                                                        ByVal TipoProdotto As String, _
                                                        ByVal TipoRiga As TipoRigaCicloAttivo, _
                                                        ByVal CodiceProdotto As String, _
                                                        ByVal UnitaMisura As String, _
                                                        ByVal Quantita As Double, _
                                                        ByVal Prezzo As Double, _
                                                        ByVal Sconto1 As Double, _
                                                        ByVal Sconto2 As Double, _
                                                        ByVal Sconto3 As Double, _
                                                        ByVal Sconto4 As Double, _
                                                        ByVal Sconto5 As Double, _
                                                        ByVal Sconto6 As Double, _
                                                        ByVal Sconto7 As Double, _
                                                        ByVal Sconto8 As Double, _
                                                        ByVal Sconto9 As Decimal, _
                                                        ByVal ScontoNC As Decimal, _
                                                        ByVal Riferimenti As String, _
                                                        ByVal DataRiferimenti As Integer, _
                                                        ByVal ChiavePadre As String, _
                                                        ByVal CodiceIva As String, _
                                                        ByVal ChiaveOrdineVendita As String, _
                                                        ByVal ChiaveRigaOrdineVendita As String, _
                                                        ByVal Promozione As Integer, _
                                                        ByVal DistintaBase As String, _
                                                        ByVal Coupon As Integer, _
                                                        ByVal Omaggio As Boolean, _
                                                        ByVal AggiornaAvanzamentoTestataOrdine As Boolean, _
                                                        ByVal DescProdotto As String, _
                                                        ByVal TipoConfezione As TipoConfezione, _
                                                        ByVal ModalitaNoOrd As Boolean, _
                                                        ByVal Commessa As String, _
                                                        ByVal UMVendita As String, _
                                                        ByVal QuantitaVendita As Decimal, _
                                                        ByVal PrezzoVendita As Decimal) As Integer

        Try
            ' Both helpers are built on the same Login, so they work on the same company and user
            ' as this class.
            Dim FunzOrdini As New FunzioniOrdiniVendita(Login)
            Dim FunzProdotti As New FunzioniProdotti(Login)

            ' Stays 0 for rows that are not articles, because the weight is computed only inside
            ' the RigaArticolo branch.
            Dim PesoInKG As Decimal = 0.0

            Dim Capozona As String
            Dim ProvvCapozona As Decimal
            Dim Agente As String
            Dim ProvvAgente As Decimal
            Dim Negozio As String
            Dim ProvvNegozio As Decimal

            'PROCESSI IL CARRELLO DELLA RIGA ORDINE PER CALCOLARE IL PESO E L'ATTRIBUZIONE DI VENDITA
            If TipoRiga = TipoRigaCicloAttivo.RigaArticolo Then
                ' A non-blank result means UMVendita is found in an_unitmisurapeso, so the selling
                ' unit is already a weight unit. This lookup receives the connection string rather
                ' than DBdata.
                If (Utility.GetCodeValue(Login.DBAziendaString, "an_unitmisurapeso", UMVendita, "CODICE", "CODICE", True, Nothing, "") & "").Trim <> "" Then
                    ' The weight comes straight from the sold quantity expressed in UMVendita,
                    ' converted by ConversionePesoProdotti.
                    PesoInKG = Utility.ConversionePesoProdotti(DBdata, DBdataTran, UMVendita, QuantitaVendita)
                    ' -1 is the conversion's failure value. Raising an exception turns it into -1
                    ' for the whole insert.
                    If PesoInKG = -1 Then
                        Throw New Exception("er_ ConversionePesoProdotti")
                    End If
                Else
                    ' Otherwise the weight is derived from the product record: its unit weight in
                    ' its own weight unit, multiplied by the quantity.
                    Dim Prodotto As FunzioniProdotti.Prodotto = FunzProdotti.PrelevaProdotto(DBdata, DBdataTran, CodiceProdotto, False, False)
                    ' A blank product code means the product could not be loaded. The message
                    ' carries the requested code for the log.
                    If (Prodotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & CodiceProdotto)

                    Dim PesoProdotto As Decimal = Utility.ConversionePesoProdotti(DBdata, DBdataTran, Prodotto.UnitaMisuraPeso, Prodotto.Peso)
                    If PesoProdotto = -1 Then
                        Throw New Exception("er_ ConversionePesoProdotti")
                    End If

                    ' Example: Quantita 12 and a converted unit weight of 0.5 give PesoInKG = 6.
                    ' This branch multiplies by Quantita, while the weight-unit branch above uses
                    ' QuantitaVendita.
                    PesoInKG = CDec(Quantita * PesoProdotto)
                End If
            End If

            ' Commission attribution defaults to empty codes and zero rates, and stays that way
            ' when the row has no linked order line.
            Capozona = ""
            ProvvCapozona = 0
            Agente = ""
            ProvvAgente = 0
            Negozio = ""
            ProvvNegozio = 0

            ' ChiaveRigaOrdineVendita is a String compared with 0, so VB converts it to a number.
            ' An empty or non-numeric value raises a cast exception, which ends in the Catch and
            ' returns -1.
            If ChiaveRigaOrdineVendita > 0 Then
                ' The row inherits the area manager, agent and shop codes and their commission
                ' rates from the order line it fulfils.
                Dim RigaOrdineEvaso As FunzioniOrdiniVendita.RigaOrdine = FunzOrdini.RecuperaRigaOrdineVendita(DBdata, DBdataTran, ChiaveRigaOrdineVendita, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                ' A key of zero or less means the order line was not found, and the insert is
                ' abandoned.
                If RigaOrdineEvaso.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVendita")

                Capozona = RigaOrdineEvaso.Capozona
                ProvvCapozona = RigaOrdineEvaso.ProvvigioneCapozona
                Agente = RigaOrdineEvaso.Agente
                ProvvAgente = RigaOrdineEvaso.ProvvigioneAgente
                Negozio = RigaOrdineEvaso.Negozio
                ProvvNegozio = RigaOrdineEvaso.ProvvigioneNegozio
            End If

            'CALCOLO L'INDICE DI RIGA NEL DOCUMENTO
            Dim ChiaveRiga As Integer = _
                InserisciRigaAllestimentoInTranisto_Dati(DBdata, DBdataTran, CausaleVendita, Magazzino, Intestatario, ClienteFatturazione, Valuta, _
                                                          DataConsegnaRichiesta, TipoProdotto, TipoRiga, CodiceProdotto, UnitaMisura, Quantita, _
                                                          Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, _
                                                          Sconto9, ScontoNC, Riferimenti, DataRiferimenti, ChiavePadre, ChiaveOrdineVendita, ChiaveRigaOrdineVendita, CodiceIva, _
                                                          PesoInKG, 0, _
                                                          Capozona, ProvvCapozona, Agente, ProvvAgente, Negozio, ProvvNegozio, Promozione, DistintaBase, Coupon, _
                                                          Omaggio, DescProdotto, TipoConfezione, ModalitaNoOrd, Commessa, _
                                                          UMVendita, QuantitaVendita, PrezzoVendita)

            ' A failed insert stops the process before any stock or order progress is touched.
            If ChiaveRiga <= 0 Then Throw New Exception("er_InserisciRigaAllestimentoInTranisto_Dati")


            'AGGIORNO LE GIACENZE IN ALLESTIMENTO E ORDINATO nel caso di riga prodotto
            If TipoRiga = TipoRigaCicloAttivo.RigaArticolo Then
                ' Stock is updated only for article rows. Comment and subtotal rows leave stock
                ' unchanged.
                Dim Giacenza As New FunzioniMagazzino(Login)

                'modificato effetto la sottrazione: da ordinato a impegnato in allestimento
                If Not Giacenza.AggiornaGiacenzaProdotto(DBdata, DBdataTran, _
                                                         Magazzino, CodiceProdotto, _
                                                         Quantita, _
                                                         FunzioniMagazzino.TipologiaGiacenza.InAllestimento, False, 0) Then
                    Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If
            End If

            ' The order-line progress update is optional. The same flag is forwarded as the last
            ' argument of aggAvanzAllestRigaOrdVen.
            If AggiornaAvanzamentoTestataOrdine Then
                If Not FunzOrdini.aggAvanzAllestRigaOrdVen(DBdata, DBdataTran, ChiaveRigaOrdineVendita, AggiornaAvanzamentoTestataOrdine) Then
                    Throw New Exception("er_aggAvanzAllestRigaOrdVen_" & ChiaveRigaOrdineVendita)
                End If
            End If


            ' Returns the CHIAVE computed by the data method. Committing is left to whoever owns
            ' the transaction.
            Return ChiaveRiga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' No rollback happens here. The transaction's owner must roll back on -1, as the
            ' connection-owning overload does.
            Return -1
        End Try
    End Function
    Private Function InserisciRigaAllestimentoInTranisto_Dati(ByRef DBdata As Odbc.OdbcConnection, _
                                                              ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                              ByVal CausaleVendita As String, _
                                                              ByVal Magazzino As String, _
                                                              ByVal Intestatario As String, _
                                                              ByVal ClienteFatturazione As String, _
                                                              ByVal Valuta As String, _
                                                              ByVal DataConsegnaRichiesta As Integer, _
                                                              ByVal TipoProdotto As String, _
                                                              ByVal TipoRiga As TipoRigaCicloAttivo, _
                                                              ByVal Prodotto As String, _
                                                              ByVal UnitaMisura As String, _
                                                              ByVal Quantita As Double, _
                                                              ByVal Prezzo As Double, _
                                                              ByVal Sconto1 As Double, _
                                                              ByVal Sconto2 As Double, _
                                                              ByVal Sconto3 As Double, _
                                                              ByVal Sconto4 As Double, _
                                                              ByVal Sconto5 As Double, _
                                                              ByVal Sconto6 As Double, _
                                                              ByVal Sconto7 As Double, _
                                                              ByVal Sconto8 As Double, _
                                                              ByVal Sconto9 As Decimal, _
                                                              ByVal ScontoNC As Decimal, _
                                                              ByVal Riferimenti As String, _
                                                              ByVal DataRiferimenti As Integer, _
                                                              ByVal ChiavePadre As String, _
                                                              ByVal ChiaveOrdineVendita As Integer, _
                                                              ByVal ChiaveRigaOrdineVendita As Integer, _
                                                              ByVal CodiceIva As String, _
                                                              ByVal PesoInKG As Decimal, _
                                                              ByVal Colli As Decimal, _
                                                              ByVal Capozona As String, _
                                                              ByVal ProvvigioneCapozona As Decimal, _
                                                              ByVal Agente As String, _
                                                              ByVal ProvvigioneAgente As Decimal, _
                                                              ByVal Negozio As String, _
                                                              ByVal ProvvigioneNegozio As Decimal, _
                                                              ByVal Promozione As Integer, _
                                                              ByVal DistintaBase As String, _
                                                              ByVal Coupon As Integer, _
                                                              ByVal Omaggio As Boolean, _
                                                              ByVal DescProdotto As String, _
                                                              ByVal TipoConfezione As TipoConfezione, _
                                                              ByVal ModalitaNoOrd As Boolean, _
                                                              ByVal Commessa As String, _
                                                              ByVal UMVendita As String, _
                                                              ByVal QuantitaVendita As Decimal, _
                                                              ByVal PrezzoVendita As Decimal) As Integer
        ' Declared outside Try so that the Catch can log the last SQL statement that was built.
        Dim StrSQL As String = ""

        Try
            ' ModalitaNoOrd switches every statement below to the table of rows that are not
            ' linked to an order.
            Dim Tabella As String = "dt_allven_tran"
            If ModalitaNoOrd Then
                Tabella = "elrelin_allven_tran"
            End If

            ' The next key is the table-wide maximum plus one, or 1 on an empty table. Example: a
            ' maximum CHIAVE of 41 gives 42.
            StrSQL = "SELECT COALESCE(MAX(CHIAVE)+1,1) FROM " & Tabella
            Dim cmd As Odbc.OdbcCommand = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
            ' The command runs on the caller's transaction so that the same connection can read
            ' its own uncommitted rows.
            Dim Chiave As Integer = cmd.ExecuteScalar

            ' ORDINAMENTO is numbered per ELEMENTO. Example: a holder whose rows have ORDINAMENTO
            ' 1 to 3 gets 4, and a holder with no rows gets 1.
            StrSQL = "SELECT COALESCE(MAX(ORDINAMENTO)+1,1) FROM " & Tabella
            StrSQL &= " WHERE ELEMENTO=?"
            cmd = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("ELEMENTO", Intestatario & "")
            Dim Ordinamento As Integer = cmd.ExecuteScalar

            ' Comment and subtotal rows are always stored with quantity 1, whatever the caller
            ' passed.
            If TipoRiga = TipoRigaCicloAttivo.RigaCommento OrElse TipoRiga = TipoRigaCicloAttivo.RigaSottototale Then
                Quantita = 1
            End If

            ' The INUSE, USERINUSE and PRGINUSE columns receive 0 and two empty strings in the
            ' VALUES list, so the new row is created free.
            StrSQL = "INSERT INTO " & Tabella & " (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
            StrSQL &= "TIPOPRODOTTO,ELEMENTO,CLIENTEFATTURAZIONE,VALUTA,"
            StrSQL &= "DATACREAZIONERIGA,CAUSALE,MAGAZZINO,DATACONSEGNARICHIESTA,CODICEARTICOLO,DESCRIZIONEARTICOLO,TIPORIGA,"
            StrSQL &= "UM,QUANTITA,PREZZO,SCONTO1,SCONTO2,SCONTO3,SCONTO4,SCONTO5,SCONTO6,SCONTO7,SCONTO8,SCONTO9,SCONTONC,"
            StrSQL &= "RIFERIMENTICLIENTE,DATARIFERIMENTICLIENTE,CHIAVEPADRE,ORDINAMENTO,CODICEIVA,CHIAVEORDINE,CHIAVERIGAORDINE,PESO,COLLI,"
            StrSQL &= "CAPOZONA,PROVVIGIONECAPOZONA,AGENTE,PROVVIGIONEAGENTE,NEGOZIO,PROVVIGIONENEGOZIO,PROMOZIONE,DISTINTABASE,COUPON,OMAGGIO,TIPOCONFEZIONE,COMMESSA,"
            StrSQL &= "UMVEN,QTAVEN,PRZVEN)"

            StrSQL &= " VALUES(0,'','',"
            ' PWDATA uses the database clock. The user, the program and the company (DITTA) come
            ' from Login, and STATO is stored empty.
            StrSQL &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
            StrSQL &= Chiave & ","
            ' Text values pass through Utility.ValidateString before being placed between single
            ' quotes.
            StrSQL &= "'" & Utility.ValidateString(TipoProdotto, MatchType.NessunoTipo) & "',"
            StrSQL &= "'" & Utility.ValidateString(Intestatario, MatchType.NessunoTipo) & "',"
            StrSQL &= "'" & Utility.ValidateString(ClienteFatturazione, MatchType.NessunoTipo) & "',"
            StrSQL &= "'" & Utility.ValidateString(Valuta, MatchType.NessunoTipo) & "',"
            ' DATACREAZIONERIGA is stored as a yyyyMMdd number taken from the application server's
            ' clock, not the database clock.
            StrSQL &= Date.Now.ToString("yyyyMMdd") & ","
            StrSQL &= "'" & Utility.ValidateString(CausaleVendita, MatchType.NessunoTipo) & "',"
            StrSQL &= "'" & Utility.ValidateString(Magazzino, MatchType.NessunoTipo) & "',"
            StrSQL &= DataConsegnaRichiesta & ","
            StrSQL &= "'" & Utility.ValidateString(Prodotto, MatchType.NessunoTipo) & "',"
            StrSQL &= "'" & Utility.ValidateString(DescProdotto, MatchType.NessunoTipo) & "',"
            ' TipoRiga is written as the enum's numeric value, inside quotes.
            StrSQL &= "'" & CStr(CInt(TipoRiga)) & "',"
            StrSQL &= "'" & Utility.ValidateString(UnitaMisura, MatchType.NessunoTipo) & "',"
            ' Numbers are rounded to 6 decimals and any comma is turned into a dot, so a comma
            ' decimal separator cannot break the literal. Example: 1,5 becomes 1.5.
            StrSQL &= Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            StrSQL &= Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
            StrSQL &= Math.Round(Sconto1, 6).ToString.Replace(",", ".") & ","
            StrSQL &= Math.Round(Sconto2, 6).ToString.Replace(",", ".") & ","
            StrSQL &= Math.Round(Sconto3, 6).ToString.Replace(",", ".") & ","
            StrSQL &= Math.Round(Sconto4, 6).ToString.Replace(",", ".") & ","
            StrSQL &= Math.Round(Sconto5, 6).ToString.Replace(",", ".") & ","
            StrSQL &= Math.Round(Sconto6, 6).ToString.Replace(",", ".") & ","
            StrSQL &= Math.Round(Sconto7, 6).ToString.Replace(",", ".") & ","
            StrSQL &= Math.Round(Sconto8, 6).ToString.Replace(",", ".") & ","
            StrSQL &= Math.Round(Sconto9, 6).ToString.Replace(",", ".") & ","
            StrSQL &= Math.Round(ScontoNC, 6).ToString.Replace(",", ".") & ","
            StrSQL &= "'" & Utility.ValidateString(Riferimenti, MatchType.NessunoTipo) & "',"
            ' The ? after DataRiferimenti is CHIAVEPADRE. The next two ? marks are CODICEIVA and
            ' DISTINTABASE, bound in that order further down.
            StrSQL &= DataRiferimenti & ",?," & Ordinamento & ","

            ' PesoInKG and Colli are not rounded; only their decimal comma is replaced with a dot.
            StrSQL &= "?," & ChiaveOrdineVendita & "," & ChiaveRigaOrdineVendita & "," & PesoInKG.ToString.Replace(",", ".") & "," & Colli.ToString.Replace(",", ".") & ","

            StrSQL &= "'" & Utility.ValidateString(Capozona, MatchType.NessunoTipo) & "',"
            StrSQL &= Math.Round(ProvvigioneCapozona, 6).ToString.Replace(",", ".") & ","
            StrSQL &= "'" & Utility.ValidateString(Agente, MatchType.NessunoTipo) & "',"
            StrSQL &= Math.Round(ProvvigioneAgente, 6).ToString.Replace(",", ".") & ","
            StrSQL &= "'" & Utility.ValidateString(Negozio, MatchType.NessunoTipo) & "',"
            ' Omaggio is stored as an integer through Convert_BooleanToInt, and TipoConfezione as
            ' its enum value.
            StrSQL &= Math.Round(ProvvigioneNegozio, 6).ToString.Replace(",", ".") & "," & Promozione & ",?," & Coupon & "," & Utility.Convert_BooleanToInt(Omaggio) & "," & CInt(TipoConfezione) & ","
            ' Commessa and UMVendita are trimmed, and a Nothing value is turned into an empty
            ' string first.
            StrSQL &= "'" & Utility.ValidateString((Commessa & "").Trim, MatchType.NessunoTipo) & "',"
            StrSQL &= "'" & Utility.ValidateString((UMVendita & "").Trim, MatchType.NessunoTipo) & "',"
            StrSQL &= Math.Round(QuantitaVendita, 6).ToString.Replace(",", ".") & ","
            StrSQL &= Math.Round(PrezzoVendita, 6).ToString.Replace(",", ".") & ")"

            cmd = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
            ' ODBC binds by position, so these three parameters must be added in the same order as
            ' their ? marks: CHIAVEPADRE, CODICEIVA, DISTINTABASE.
            cmd.Parameters.AddWithValue("CHIAVEPADRE", ChiavePadre & "")
            cmd.Parameters.AddWithValue("CODICEIVA", CodiceIva & "")
            cmd.Parameters.AddWithValue("DISTINTABASE", DistintaBase & "")
            ' Exactly one inserted row counts as success. Any other count is treated as an error.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciRigaAllestimentoInTranisto_Dati")

            ' The returned key is the value computed before the insert; it is not read back from
            ' the table.
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Logs the full statement at debug level alongside the exception, to help reproduce
            ' the failing insert.
            Utility.LogRecord("strsql", StrSQL, LogLevel.DebugInfo, "PWNET")
            Return -1
        End Try
    End Function

    Public Function EliminaRigaAllestimentoInTransito(ByVal Chiave As Integer, ByVal AggiornaAvanzamentoTestataOrdine As Boolean, ByVal ModalitaNoOrd As Boolean) As Boolean
        ' Connection and transaction live outside Try so that Catch can roll back and Finally can
        ' close.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            ' The inner overload reports failure as False. Converting it to an exception routes it
            ' into the rollback path.
            If Not EliminaRigaAllestimentoInTransito(DBdata, DBdataTran, Chiave, AggiornaAvanzamentoTestataOrdine, ModalitaNoOrd) Then
                Throw New Exception("er_EliminaRigaAllestimentoInTransito")
            End If

            ' The commit happens only after the row has been loaded and deleted successfully.
            DBdataTran.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            ' Rolls back whatever the deletion had already changed. It is skipped when the failure
            ' happened before BeginTransaction.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State Then DBdata.Close()
        End Try
    End Function
    Public Function EliminaRigaAllestimentoInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal AggiornaAvanzamentoTestataOrdine As Boolean, ByVal ModalitaNoOrd As Boolean) As Boolean
        Try
            ' The row is loaded first, from the table chosen by ModalitaNoOrd, so that the
            ' deletion overload gets the full structure instead of a bare key.
            Dim RigaAlle As RigaAllestimentoInTransito = RecuperaRigaAllestimentoInTransito(DBdata, DBdataTran, Chiave, ModalitaNoOrd)
            ' A key of zero or less means no row exists for this Chiave, and the deletion stops
            ' there.
            If RigaAlle.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaAllestimentoInTransito")

            ' The structure-based overload does the actual deletion. Its False result is turned
            ' into an exception, which is logged and returned as False.
            If Not EliminaRigaAllestimentoInTransito(DBdata, DBdataTran, RigaAlle, AggiornaAvanzamentoTestataOrdine, ModalitaNoOrd) Then Throw New Exception("er_EliminaRigaAllestimentoInTransito")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

End Class
