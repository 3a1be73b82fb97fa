' Picks which date governs price-list validity, turns that choice into a yyyyMMdd integer, reads
' price-list headers from dt_listin_head (directly or through a row of dt_listin_rows or
' dt_scoxcatpr), and resolves the price-list key for an element, order type, currency and date.
' Most lookups come as pairs: an overload that opens and closes its own ODBC connection from
' Login.DBAziendaString, which delegates to an overload that uses the caller's open connection.
' Instance methods rely on the Login and Utility fields set by the constructor, while the two
' Shared date helpers build their own Utility from the Login passed in. Errors are logged through
' Utility.LogRecord and turned into Nothing, 0 or a default value rather than rethrown.
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniListini

    ''' <summary>
    ''' Sets the Login and Utility fields that every instance method below reads for the connection
    ''' string, company code, company currency and error logging, so an instance must be built from
    ''' a filled StrutturaLogin before any lookup.
    ''' </summary>
    Sub New(ByVal LoginValue As StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub
    ''' <summary>
    ''' Reads the DATAVALIDITALISTINO order parameter and maps it to a DataValiditaListino,
    ''' defaulting to DataImmissione when the key is absent, blank, unrecognised or the read fails.
    ''' </summary>
    Public Shared Function CalcolaTipoDataValidita(ByVal Login As StrutturaLogin, ByVal ListaParametriOrdini As Dictionary(Of String, String)) As DataValiditaListino
        Dim Utility As New TelnoVan.TelnoVan(Login)

        Try
            Dim TipoDataValidita As DataValiditaListino = DataValiditaListino.DataImmissione

            ' Appending "" turns a Nothing value into an empty string, so a key that is present
            ' but holds Nothing or blanks counts as not set.
            If ListaParametriOrdini.ContainsKey("DATAVALIDITALISTINO") AndAlso (ListaParametriOrdini("DATAVALIDITALISTINO") & "").Trim <> "" Then
                Dim NumeroDatavalidita As Integer = 0
                If Integer.TryParse((ListaParametriOrdini("DATAVALIDITALISTINO") & "").Trim, NumeroDatavalidita) Then
                    ' Numeric text is converted straight to the enum, so any integer is taken as
                    ' the enum value as it stands, whether or not a named member has that value.
                    TipoDataValidita = NumeroDatavalidita
                Else
                    ' Names are compared exactly, case included, and any text other than these two
                    ' leaves the DataImmissione default in place.
                    Select Case (ListaParametriOrdini("DATAVALIDITALISTINO") & "").Trim
                        Case "DataImmissione"
                            TipoDataValidita = DataValiditaListino.DataImmissione
                        Case "DataConsegnaRichiesta"
                            TipoDataValidita = DataValiditaListino.DataConsegnaRichiesta
                    End Select
                End If
            End If
            CalcolaTipoDataValidita = TipoDataValidita
        Catch ex As Exception
            ' A Nothing dictionary, for example, throws on ContainsKey and ends here, giving
            ' DataImmissione after logging.
            Utility.LogRecord(ex, Login.Utente)
            CalcolaTipoDataValidita = DataValiditaListino.DataImmissione
        End Try
    End Function
    ''' <summary>
    ''' Returns the validity date as a yyyyMMdd integer: the order date or the requested delivery
    ''' date depending on TipoData, with today's date as the last fallback.
    ''' </summary>
    Public Shared Function CalcolaDataValiditaListino(ByVal Login As StrutturaLogin, ByVal TipoData As DataValiditaListino, ByVal DataOrdine As Int32, ByVal DataConsegnaRichiesta As String) As Int32
        Dim Utility As New TelnoVan.TelnoVan(Login)

        Try
            Dim Risultato As Integer = 0
            Select Case TipoData
                Case DataValiditaListino.DataImmissione
                    ' DataOrdine arrives as an integer, so it is checked as text with
                    ' Utility.IsDate; if it fails, today's date is formatted as yyyyMMdd and
                    ' converted with CInt.
                    Risultato = CInt(If(Utility.IsDate(CStr(DataOrdine)), DataOrdine, Date.Today.ToString("yyyyMMdd"))) ' Siccome è un intero lo verifico
                Case DataValiditaListino.DataConsegnaRichiesta
                    If Utility.IsDate(DataConsegnaRichiesta) Then
                        ' Only a delivery date accepted by Utility.IsDate is parsed; otherwise
                        ' Risultato stays 0 and the fallback below applies.
                        Risultato = Integer.Parse(DataConsegnaRichiesta)
                    End If
            End Select
            ' Zero covers an invalid delivery date and any TipoData value neither case matched, so
            ' both fall back to the order date or today.
            If Risultato = 0 Then Risultato = CInt(If(Utility.IsDate(CStr(DataOrdine)), DataOrdine, Date.Today.ToString("yyyyMMdd")))
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Same fallback as above, used when anything in the Try throws, such as Integer.Parse
            ' rejecting the delivery-date text.
            Return CInt(If(Utility.IsDate(CStr(DataOrdine)), DataOrdine, Date.Today.ToString("yyyyMMdd")))
        End Try
    End Function

#Region "Informazioni Listino"
    ''' <summary>
    ''' Copies the columns of the row the enumerator currently points at into a Listino, so the
    ''' caller must have called MoveNext first; a missing column or failed assignment is logged and
    ''' gives Nothing.
    ''' </summary>
    Private Function RiempiStrutturaListino(ByVal RigheDati As IEnumerator) As Listino
        Try
            Return New Listino With
            {
                .Inuse = RigheDati.Current("INUSE"),
                .UserInuse = RigheDati.Current("USERINUSE"),
                .PrgInuse = RigheDati.Current("PRGINUSE"),
                .Ditta = RigheDati.Current("DITTA"),
                .Stato = RigheDati.Current("STATO"),
                .Chiave = RigheDati.Current("CHIAVE"),
                .Codice = RigheDati.Current("CODICE"),
                .Descrizione = RigheDati.Current("DESCRIZIONE"),
                .TipoElemento = RigheDati.Current("TIPOELEMENTO"),
                .CategoriaElemento = RigheDati.Current("CATEGORIAELEMENTO"),
                .CodiceElemento = RigheDati.Current("CODICEELEMENTO"),
                .Valuta = RigheDati.Current("VALUTA"),
                .Associazione = RigheDati.Current("ASSOCIAZIONE"),
                .Consorzio = RigheDati.Current("CONSORZIO"),
                .FaseLavorazione = RigheDati.Current("FASELAVORAZIONE"),
                .Magazzino = RigheDati.Current("MAGAZZINO"),
                .Speciale = RigheDati.Current("SPECIALE"),
                .PrezzoMinimoVendita = RigheDati.Current("PREZZOMINIMOVENDITA")
           }
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens a dedicated connection, delegates to the connection overload and closes it; any
    ''' failure is logged and gives Nothing.
    ''' </summary>
    Public Function RecuperaInformazioniListino(ByVal ChiaveListino As Integer) As Listino
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Risultato As Listino = RecuperaInformazioniListino(DBdata, ChiaveListino)
            DBdata.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Reached on every path; on success the connection is already closed, so this only
            ' acts when an exception left it open.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Runs the lookup with no transaction by passing Nothing to the three-argument overload.
    ''' </summary>
    Public Function RecuperaInformazioniListino(ByRef DBdata As OdbcConnection, ByVal ChiaveListino As Integer) As Listino
        Try
            Return RecuperaInformazioniListino(DBdata, Nothing, ChiaveListino)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads the dt_listin_head record with the given key that is visible to the login's company,
    ''' working inside DBDataTran when one is supplied.
    ''' </summary>
    Public Function RecuperaInformazioniListino(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveListino As Integer) As Listino
        Try
            Dim RisultatoListino As New Listino
            Dim command As OdbcCommand = Nothing
            ' Header rows with no company, a blank company or the login's company all qualify; the
            ' key is appended as integer text while the company goes through the ? placeholder.
            Dim SqlCommandString As String = "SELECT * FROM " & _
                            "dt_listin_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVE=" & ChiaveListino
            ' A command on a connection with a pending local transaction must be enlisted in it,
            ' so the transaction is attached whenever the caller passes one.
            If DBDataTran Is Nothing Then
                command = New OdbcCommand(SqlCommandString, DBdata)
            Else
                command = New OdbcCommand(SqlCommandString, DBdata, DBDataTran)
            End If
            ' ODBC placeholders are positional, so this value fills the single ? regardless of the
            ' "@DITTA" name.
            command.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim adapter As New OdbcDataAdapter(command)
            Dim dataT2 As New DataTable
            adapter.Fill(dataT2)

            Dim RigheDati As IEnumerator = dataT2.Rows.GetEnumerator
            ' If several rows match, such as a blank-company row and a company row sharing the
            ' key, the last one filled wins; with no rows the empty Listino created above comes
            ' back, not Nothing.
            While RigheDati.MoveNext
                ' A failed row mapping yields Nothing here, which becomes the result unless a
                ' later row replaces it.
                RisultatoListino = RiempiStrutturaListino(RigheDati)
            End While
            Return RisultatoListino
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same own-connection wrapper, keyed on a price-list row rather than on the price-list itself.
    ''' </summary>
    Public Function RecuperaInformazioniListinoDaChiaveRiga(ByVal ChiaveRiga As Integer) As Listino
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Risultato As Listino = RecuperaInformazioniListinoDaChiaveRiga(DBdata, ChiaveRiga)
            DBdata.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaInformazioniListinoDaChiaveRiga(ByRef DBdata As OdbcConnection, ByVal ChiaveRiga As Integer) As Listino
        Try
            ' Passes the table dt_listin_rows, the row key and the column names CHIAVE and
            ' CHIAVELISTINO to Utility.GetCodeValue, then uses the integer it returns as the
            ' header key; no transaction is involved.
            Dim ChiaveListino As Integer = Utility.GetCodeValue(DBdata, "dt_listin_rows", ChiaveRiga, "CHIAVE", "CHIAVELISTINO")
            Return RecuperaInformazioniListino(DBdata, ChiaveListino)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Own-connection wrapper for the lookup keyed on a category-discount row.
    ''' </summary>
    Public Function RecuperaInformazioniListinoDaChiaveRigaScontiCategorieProdotti(ByVal ChiaveRiga As Integer) As Listino
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Risultato As Listino = RecuperaInformazioniListinoDaChiaveRigaScontiCategorieProdotti(DBdata, ChiaveRiga)
            DBdata.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaInformazioniListinoDaChiaveRigaScontiCategorieProdotti(ByRef DBdata As OdbcConnection, ByVal ChiaveRiga As Integer) _
    As Listino
        Try
            ' Same two-step lookup as the dt_listin_rows version, reading the header key through
            ' the dt_scoxcatpr table instead.
            Dim ChiaveListino As Integer = Utility.GetCodeValue(DBdata, "dt_scoxcatpr", ChiaveRiga, "CHIAVE", "CHIAVELISTINO")
            Return RecuperaInformazioniListino(DBdata, ChiaveListino)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region
#Region "Recupero lista dei listini associati a particolari catene del giano"
    ''' <summary>
    ''' Own-connection wrapper for the price-list key resolution; because the function returns
    ''' Integer, Return Nothing in the handler yields 0.
    ''' </summary>
    Public Function RecuperaChiaveListinoAssociatoAdEntita(ByVal ValiditaAl As Integer, ByVal Valuta As String, ByVal TipoElemento As String, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByVal CodiceElemento As String, ByVal CategoriaElemento As String, ByVal CodiceConsorzio As String, ByVal CodiceAssociazione As String, ByVal ForzaCodiceListino As String) As Integer
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Risultato As Integer = RecuperaChiaveListinoAssociatoAdEntita(DBdata, ValiditaAl, Valuta, TipoElemento, TipoOrdine, CodiceElemento, CategoriaElemento, CodiceConsorzio, CodiceAssociazione, ForzaCodiceListino)
            DBdata.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function


    ''' <summary>
    ''' Resolves the price-list key for an element, order type, currency and validity date, letting
    ''' the element's financial parameters override the forced price-list code; returns 0 after
    ''' logging on any failure.
    ''' </summary>
    Public Function RecuperaChiaveListinoAssociatoAdEntita(ByRef DBdata As OdbcConnection, ByVal ValiditaAl As Integer, ByVal Valuta As String, ByVal TipoElemento As String, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByVal CodiceElemento As String, ByVal CategoriaElemento As String, ByVal CodiceConsorzio As String, ByVal CodiceAssociazione As String, ByVal ForzaCodiceListino As String) As Integer
        Try
            ' The = "" comparison is also true for a Nothing string, so either case uses the
            ' company currency.
            If Valuta = "" Then Valuta = Login.ValutaAzienda
            Dim CodiceListinoAssociato As Integer = 0
            ' Stays an empty record when no element code is given, and is passed to the
            ' calculation in that state.
            Dim AnagraficaFornitore As New FunzioniElementi.AnagraficaElementi
            If (CodiceElemento & "").Trim <> "" Then
                Dim Elementi As New FunzioniElementi(Login)
                AnagraficaFornitore = Elementi.PrelevaAnagraficaElementi(DBdata, CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                ' An empty code after the read means the element was not found; the thrown message
                ' is logged and the method returns 0.
                If (AnagraficaFornitore.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")

                Dim ParametriFinanziari As FunzioniElementi.ParametriFinanziari = AnagraficaFornitore.AttributiFinanziari
                ' When the element has financial parameters, the caller's ForzaCodiceListino is
                ' replaced for Acquisto, ContoLavoro and Vendita even if the stored code is blank,
                ' which then skips the forced pass; other order types keep the caller's value.
                If ParametriFinanziari.Codice > 0 Then
                    Select Case TipoOrdine
                        Case TipoOrdine.Acquisto
                            ForzaCodiceListino = ParametriFinanziari.ListinoAcquisto
                        Case TipoOrdine.ContoLavoro
                            ForzaCodiceListino = ParametriFinanziari.ListinoContoLavoro
                        Case TipoOrdine.Vendita
                            ForzaCodiceListino = ParametriFinanziari.ListinoVendita
                    End Select
                End If
            End If
            ' Gestione del codice listino passato come parametro : evita forzature palesi
            If (ForzaCodiceListino & "").Trim <> "" Then

                ' First pass with the forced code; a False result throws and the method returns 0.
                If Not RecuperaChiaveListinoAssociatoAdEntita_Calcola(DBdata, CodiceListinoAssociato, _
                        ValiditaAl, Valuta, TipoElemento, TipoOrdine, AnagraficaFornitore, CategoriaElemento, CodiceConsorzio, _
                        CodiceAssociazione, ForzaCodiceListino, False) Then Throw New Exception("er_RecuperaChiaveListinoAssociatoAdEntita_Calcola")
            End If
            ' Gestione del listino standard IN USO : deve diventare il listino di default cosi non va in errore 
            ' In questo caso ignoro il parametro passato e forzo il codice come vuoto per fare in modo che utilizzi 
            ' il listino standard della ditta
            If Not RecuperaChiaveListinoAssociatoAdEntita_Calcola(DBdata, CodiceListinoAssociato, _
                    ValiditaAl, Valuta, TipoElemento, TipoOrdine, AnagraficaFornitore, CategoriaElemento, CodiceConsorzio, _
                    CodiceAssociazione, "", False) Then Throw New Exception("er_RecuperaChiaveListinoAssociatoAdEntita_Calcola")
            ' Returns CodiceListinoAssociato as it stands after the second calculation, which
            ' always runs with an empty forced code after any first pass; both calls receive the
            ' same variable.
            Return CodiceListinoAssociato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Own-connection wrapper for the PMV variant, with the same 0-on-error behaviour.
    ''' </summary>
    Public Function RecuperaChiaveListinoAssociatoAdEntitaPMV(ByVal ValiditaAl As Integer, ByVal Valuta As String, ByVal TipoElemento As String, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByVal CodiceElemento As String, ByVal CategoriaElemento As String, ByVal CodiceConsorzio As String, ByVal CodiceAssociazione As String, ByVal ForzaCodiceListino As String) As Integer
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Risultato As Integer = RecuperaChiaveListinoAssociatoAdEntitaPMV(DBdata, ValiditaAl, Valuta, TipoElemento, TipoOrdine, CodiceElemento, CategoriaElemento, CodiceConsorzio, CodiceAssociazione, ForzaCodiceListino)
            DBdata.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Follows the same steps as the overload above; the only difference is True instead of False
    ''' as the last argument to both RecuperaChiaveListinoAssociatoAdEntita_Calcola calls.
    ''' </summary>
    Public Function RecuperaChiaveListinoAssociatoAdEntitaPMV(ByRef DBdata As OdbcConnection, ByVal ValiditaAl As Integer, ByVal Valuta As String, ByVal TipoElemento As String, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByVal CodiceElemento As String, ByVal CategoriaElemento As String, ByVal CodiceConsorzio As String, ByVal CodiceAssociazione As String, ByVal ForzaCodiceListino As String) As Integer
        Try
            If Valuta = "" Then Valuta = Login.ValutaAzienda
            Dim CodiceListinoAssociato As Integer = 0
            Dim AnagraficaFornitore As New FunzioniElementi.AnagraficaElementi
            If (CodiceElemento & "").Trim <> "" Then
                Dim Elementi As New FunzioniElementi(Login)
                AnagraficaFornitore = Elementi.PrelevaAnagraficaElementi(DBdata, CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                If (AnagraficaFornitore.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")

                Dim ParametriFinanziari As FunzioniElementi.ParametriFinanziari = AnagraficaFornitore.AttributiFinanziari
                If ParametriFinanziari.Codice > 0 Then
                    Select Case TipoOrdine
                        Case TipoOrdine.Acquisto
                            ForzaCodiceListino = ParametriFinanziari.ListinoAcquisto
                        Case TipoOrdine.ContoLavoro
                            ForzaCodiceListino = ParametriFinanziari.ListinoContoLavoro
                        Case TipoOrdine.Vendita
                            ForzaCodiceListino = ParametriFinanziari.ListinoVendita
                    End Select
                End If
            End If
            ' Gestione del codice listino passato come parametro : evita forzature palesi
            If (ForzaCodiceListino & "").Trim <> "" Then

                If Not RecuperaChiaveListinoAssociatoAdEntita_Calcola(DBdata, CodiceListinoAssociato, _
                        ValiditaAl, Valuta, TipoElemento, TipoOrdine, AnagraficaFornitore, CategoriaElemento, CodiceConsorzio, _
                        CodiceAssociazione, ForzaCodiceListino, True) Then Throw New Exception("er_RecuperaChiaveListinoAssociatoAdEntita_Calcola")
            End If
            ' Gestione del listino standard IN USO : deve diventare il listino di default cosi non va in errore 
            ' In questo caso ignoro il parametro passato e forzo il codice come vuoto per fare in modo che utilizzi 
            ' il listino standard della ditta
            If Not RecuperaChiaveListinoAssociatoAdEntita_Calcola(DBdata, CodiceListinoAssociato, _
                    ValiditaAl, Valuta, TipoElemento, TipoOrdine, AnagraficaFornitore, CategoriaElemento, CodiceConsorzio, _
                    CodiceAssociazione, "", True) Then Throw New Exception("er_RecuperaChiaveListinoAssociatoAdEntita_Calcola")
            ' Value left in CodiceListinoAssociato after the second, empty-code calculation.
            Return CodiceListinoAssociato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

End Class
