' Reads sales order headers from the company database over ODBC and maps each row into a
' TestataOrdineVendita. The constructor stores the login and builds the TelnoVan helper that every
' method uses for queries and for error logging. Calls pass along a chain: the
' RecuperaTestataOrdineVendita overloads that take no transaction open a connection or pass
' Nothing on, the transaction overload runs the query, and the matching row goes to
' RiempiStrutturaTestataOrdineVendita to be mapped. Errors are logged with Login.Utente and turned
' into a Nothing result instead of being rethrown. The two Origine functions convert between the
' enum and the uppercase codes stored in the ORIGINE column.
Imports System.Data.Odbc
Imports System.Math
Imports TelnoVan.TelnoVan
Imports TelnoVan.clsExcel
Imports TelnoVan.clsCSV

Partial Public Class FunzioniOrdiniVendita

    ''' <summary>
    ''' Shared by every instance method: it supplies the connection string and the user name written
    ''' with each logged error.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Built from Login in the constructor, so it always logs against the same login the queries
    ''' use.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan

    Public Sub New(ByVal LoginValue As Object)
        ' LoginValue is typed Object, so anything that is not a StrutturaLogin makes CType throw
        ' here and no instance is created.
        Login = CType(LoginValue, TelnoVan.TelnoVan.StrutturaLogin)
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    ''' <summary>
    ''' Any value not listed falls back to "PEGASOWEB", the same code used for PegasoWeb itself. The
    ''' seven listed members round-trip through Origine_StringToEnum.
    ''' </summary>
    Shared Function Origine_EnumToString(ByVal Valore As Origine) As String
        Select Case Valore
            Case Origine.PegasoWeb
                Return "PEGASOWEB"
            Case Origine.Web
                Return "WEB"
            Case Origine.Store
                Return "STORE"
            Case Origine.MarketPlace
                Return "MKTPLACE"
            Case Origine.BackOffice
                Return "BACKOFFICE"
            Case Origine.Shopify
                Return "SHOPIFY"
            Case Origine.Amazon
                Return "AMAZON"
            Case Else
                Return "PEGASOWEB"
        End Select
    End Function

    ''' <summary>
    ''' Matching is exact and case-sensitive, so "web" or " WEB" both yield PegasoWeb, as does any
    ''' unknown or empty code.
    ''' </summary>
    Shared Function Origine_StringToEnum(ByVal Valore As String) As Origine
        Select Case Valore
            Case "PEGASOWEB"
                Return Origine.PegasoWeb
            Case "WEB"
                Return Origine.Web
            Case "STORE"
                Return Origine.Store
            Case "MKTPLACE"
                Return Origine.MarketPlace
            Case "BACKOFFICE"
                Return Origine.BackOffice
            Case "SHOPIFY"
                Return Origine.Shopify
            Case "AMAZON"
                Return Origine.Amazon
            Case Else
                Return Origine.PegasoWeb
        End Select
    End Function

    ''' <summary>
    ''' The enumerator must already sit on a row (MoveNext returned True), and columns are read from
    ''' Current by name. Any missing column or failed conversion is logged and the whole header
    ''' comes back as Nothing, never as a partly filled object.
    ''' </summary>
    Private Function RiempiStrutturaTestataOrdineVendita(ByVal RigheDati As IEnumerator) As TestataOrdineVendita
        Try
            Dim Testata As New TestataOrdineVendita()
            Testata.Chiave = RigheDati.Current("CHIAVE")
            Testata.Stato = RigheDati.Current("STATO")
            Testata.NumeroOrdine = RigheDati.Current("NUMEROORDINE")
            Testata.DataOrdine = RigheDati.Current("DATAORDINE")
            Testata.IntestatarioOriginale = RigheDati.Current("INTESTATARIO")
            Testata.ClienteFatturazione = RigheDati.Current("CLIENTEFATTURAZIONE")
            Testata.Valuta = RigheDati.Current("VALUTA")
            Testata.UserCreazione = RigheDati.Current("USERCREAZIONE")
            Testata.DataCreazione = RigheDati.Current("DATACREAZIONE")
            ' Stampato stays False when the column is null or blank. Appending "" turns DBNull
            ' into an empty string before the Trim check.
            Testata.Stampato = False
            If (RigheDati.Current.Item("STAMPATO") & "").trim <> "" Then Testata.Stampato = Boolean.Parse(RigheDati.Current.Item("STAMPATO") & "")
            ' The INVIATO code is trimmed and uppercased before conversion, so " s " and "S" are
            ' handled the same way.
            Testata.Inviato = FunzioniDocumentale.ConvertiStatoInvio_DaCodice_AEnumeratore(Login, Utility, (RigheDati.Current.Item("INVIATO") & "").ToString.Trim.ToUpper)
            Testata.Origine = Origine_StringToEnum(RigheDati.Current.Item("ORIGINE"))
            ' CInt fails on a null APPROVATO, which sends the whole read into the Catch.
            Testata.Approvato = CInt(RigheDati.Current.Item("APPROVATO"))
            Testata.TotaleOrdine = RigheDati.Current.Item("TOTALEORDINE")
            Testata.TotaleOrdineVA = RigheDati.Current.Item("TOTALEORDINEVA")
            Testata.Descrizione = RigheDati.Current.Item("DESCRIZIONE")
            Testata.Causale = RigheDati.Current.Item("CAUSALE")
            Testata.IndirizzoAlternativo = RigheDati.Current.Item("INDIRIZZOALTERNATIVO")
            Testata.ModalitaPagamento = RigheDati.Current.Item("MODALITAPAGAMENTO")
            Testata.Magazzino = RigheDati.Current.Item("MAGAZZINO")
            ' Unlike STAMPATO, this column has no blank check, so a value that Boolean.Parse
            ' rejects makes the method return Nothing.
            Testata.Pagato = Boolean.Parse(RigheDati.Current.Item("PAGATO"))
            ' Codes are trimmed and uppercased first. For example, " p " becomes "P" and maps to
            ' Parziale, while a blank, null or unknown code maps to NonIniziata.
            Select Case (RigheDati.Current.Item("AVANZAMENTOALLESTIMENTO") & "").ToString.Trim.ToUpper
                Case "N"
                    Testata.AvanzamentoAllestimento = Avanzamento.NonIniziata
                Case "P"
                    Testata.AvanzamentoAllestimento = Avanzamento.Parziale
                Case "C"
                    Testata.AvanzamentoAllestimento = Avanzamento.Completata
                Case Else
                    Testata.AvanzamentoAllestimento = Avanzamento.NonIniziata
            End Select
            Testata.ValoreAllestimento = RigheDati.Current.Item("VALOREALLESTIMENTO")
            Testata.DataAllestimento = RigheDati.Current.Item("DATAALLESTIMENTO")
            ' Uses the same N/P/C mapping as allestimento, with NonIniziata as the default.
            Select Case (RigheDati.Current.Item("AVANZAMENTOBOLLETTAZIONE") & "").ToString.Trim.ToUpper
                Case "N"
                    Testata.AvanzamentoBolletazione = Avanzamento.NonIniziata
                Case "P"
                    Testata.AvanzamentoBolletazione = Avanzamento.Parziale
                Case "C"
                    Testata.AvanzamentoBolletazione = Avanzamento.Completata
                Case Else
                    Testata.AvanzamentoBolletazione = Avanzamento.NonIniziata
            End Select
            Testata.ValoreBolletazione = RigheDati.Current.Item("VALOREBOLLETTAZIONE")
            Testata.DataBolletazione = RigheDati.Current.Item("DATABOLLETTAZIONE")
            ' Uses the same N/P/C mapping, so a null AVANZAMENTOFATTURAZIONE reads as NonIniziata.
            Select Case (RigheDati.Current.Item("AVANZAMENTOFATTURAZIONE") & "").ToString.Trim.ToUpper
                Case "N"
                    Testata.AvanzamentoFatturazione = Avanzamento.NonIniziata
                Case "P"
                    Testata.AvanzamentoFatturazione = Avanzamento.Parziale
                Case "C"
                    Testata.AvanzamentoFatturazione = Avanzamento.Completata
                Case Else
                    Testata.AvanzamentoFatturazione = Avanzamento.NonIniziata
            End Select
            Testata.ValoreFatturazione = RigheDati.Current.Item("VALOREFATTURAZIONE")
            Testata.DataFatturazione = RigheDati.Current.Item("DATAFATTURAZIONE")
            Testata.ModalitaConsegna = RigheDati.Current.Item("MODALITACONSEGNA")
            Testata.ModalitaSpedizione = RigheDati.Current.Item("MODALITASPEDIZIONE")
            Testata.IDTransazionePayPal = RigheDati.Current.Item("IDTRANSAZIONEPAYPAL")
            Testata.DataConsegnaRichiesta = RigheDati.Current.Item("DATACONSEGNARICHIESTA")
            Testata.DataConsegnaConfermata = RigheDati.Current.Item("DATACONSEGNACONFERMATA")
            Testata.Vettore = RigheDati.Current.Item("VETTORE")
            Testata.Vettore2 = RigheDati.Current.Item("VETTORE2")
            ' Uses the same N/P/C mapping, with NonIniziata as the default.
            Select Case (RigheDati.Current.Item("AVANZAMENTOAPPROVIGIONAMENTO") & "").ToString.Trim.ToUpper
                Case "N"
                    Testata.AvanzamentoApprovigionamento = Avanzamento.NonIniziata
                Case "P"
                    Testata.AvanzamentoApprovigionamento = Avanzamento.Parziale
                Case "C"
                    Testata.AvanzamentoApprovigionamento = Avanzamento.Completata
                Case Else
                    Testata.AvanzamentoApprovigionamento = Avanzamento.NonIniziata
            End Select
            Testata.DataApprovigionamento = RigheDati.Current.Item("DATAAPPROVIGIONAMENTO")
            ' Uses the same guard as Stampato: False unless the column holds text, which
            ' Boolean.Parse then accepts as "True" or "False" in any letter case.
            Testata.TotaleOrdineForzato = False
            If (RigheDati.Current.Item("TOTALEORDINEFORZATO") & "").trim <> "" Then Testata.TotaleOrdineForzato = Boolean.Parse(RigheDati.Current.Item("TOTALEORDINEFORZATO"))
            Testata.ContattoRifFatturazione = RigheDati.Current.Item("CONTATTORIFFATTURAZIONE")
            Testata.ContattoRiFSpedizione = RigheDati.Current.Item("CONTATTORIFSPEDIZIONE")
            Testata.BancaAppoggio = RigheDati.Current.Item("BANCAAPPOGGIO")
            Testata.OrigineMerce = RigheDati.Current.Item("ORIGINEMERCE")
            Testata.Revisione = RigheDati.Current.Item("REVISIONE")
            Testata.ScontoPagamento = RigheDati.Current.Item("SCONTOPAGAMENTO")
            Testata.PreparatoUser = RigheDati.Current.Item("PREPARATOUSER")
            Testata.PreparatoData = RigheDati.Current.Item("PREPARATODATA")
            Testata.BancaCliente = RigheDati.Current.Item("BANCACLIENTE")
            Testata.BlkConsegne = RigheDati.Current.Item("BLKCONSEGNE")
            Testata.NotaBlk = RigheDati.Current.Item("NOTABLK")
            ' The field is only set when the column is not DBNull. Otherwise DataOraSpedizione
            ' keeps the default it has in a new TestataOrdineVendita.
            If Not RigheDati.Current.Item("DATAORASPEDIZIONE") Is System.DBNull.Value Then Testata.DataOraSpedizione = RigheDati.Current.Item("DATAORASPEDIZIONE")
            Testata.DettagliRitiro = RigheDati.Current.Item("DETTAGLIRITIRO")
            Testata.AspettoBeni1 = RigheDati.Current.Item("ASPETTOESTERIOREDEIBENI1")
            Testata.AspettoBeni2 = RigheDati.Current.Item("ASPETTOESTERIOREDEIBENI2")
            Testata.InviatoFlusso = RigheDati.Current.Item("INVIATOFLUSSO")
            Testata.Variazioni = RigheDati.Current.Item("VARIAZIONI")
            Testata.Anno = RigheDati.Current.Item("ANNO")
            Testata.CodContatore = RigheDati.Current.Item("CODCONTATORE")
            Testata.IDEsterno = RigheDati.Current.Item("IDESTERNO")
            Testata.ChiaveListino = RigheDati.Current.Item("CHIAVELISTINO")
            Testata.BlkOrdInDDT = RigheDati.Current.Item("BLKORDINDDT")
            Testata.BlkDDTInFat = RigheDati.Current.Item("BLKDDTINFAT")
            Return Testata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection. It opens the connection from Login.DBAziendaString, delegates to the
    ''' transaction overload with no transaction, and the Finally block closes the connection if an
    ''' exception left it open.
    ''' </summary>
    Public Function RecuperaTestataOrdineVendita(ByVal Chiave As Integer) As TestataOrdineVendita
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Dati As TestataOrdineVendita = Me.RecuperaTestataOrdineVendita(DBData, Nothing, Chiave)
            DBData.Close()
            Return Dati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' The caller owns the connection: it must already be open, and it is not closed here.
    ''' </summary>
    Public Function RecuperaTestataOrdineVendita(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As TestataOrdineVendita
        Try
            Return RecuperaTestataOrdineVendita(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Dati starts as a new empty header, so a key with no matching row returns an empty object.
    ''' Nothing is returned only when an error occurs.
    ''' </summary>
    Public Function RecuperaTestataOrdineVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As TestataOrdineVendita
        Try
            Dim Dati As New TestataOrdineVendita
            ' Chiave is an Integer, so the concatenated WHERE clause can only hold a number.
            Dim Condizione As String = "SELECT * FROM dt_ordven_head WHERE CHIAVE=" & Chiave
            Dim Righe As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Condizione)
            ' A Nothing enumerator means the query failed. Throwing puts the query text into the
            ' logged error before the method returns Nothing.
            If Righe Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Condizione)
            ' Only the first row is mapped. If the mapping fails, Dati becomes Nothing and that is
            ' what the caller receives.
            If Righe.MoveNext Then Dati = Me.RiempiStrutturaTestataOrdineVendita(Righe)
            Return Dati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection, delegates to the overload that takes that connection and Elemento,
    ''' and closes it afterwards. Returns Nothing on any error.
    ''' </summary>
    Public Function RecuperaTestateOrdiniVendita(ByVal Elemento As String) As ArrayList
        Dim DBdatiLocal As New OdbcConnection()
        Try
            DBdatiLocal.ConnectionString = Login.DBAziendaString
            DBdatiLocal.Open()
            Dim Lista As ArrayList = RecuperaTestateOrdiniVendita(DBdatiLocal, Elemento)
            DBdatiLocal.Close()
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Runs on both paths. After the normal Close the state is already Closed, so it only
            ' acts when an exception interrupted the try block.
            If DBdatiLocal.State <> ConnectionState.Closed Then DBdatiLocal.Close()
        End Try
    End Function

End Class
