' Loads sales delivery note (DDT) headers from the company database over ODBC and maps result rows
' into TestataDDTVendita and IndizzoDDTVendita objects. The lookups come in layers: one overload
' opens and closes its own connection from the login's connection string, one takes an open
' connection, and one also takes an optional transaction. The outer overloads pass Nothing as the
' transaction and delegate inward. The innermost query fills a DataSet and hands a row enumerator
' to the mapping function. Every method catches exceptions, logs them through Utility with the
' current user and returns Nothing, so callers must check for Nothing.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniDDTVendita
    ''' <summary>
    ''' Shared by all methods: supplies the connection string, the company code used in the DITTA
    ''' filter, and the user name written with logged errors.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' LoginValue is typed Object and converted to StrutturaLogin on assignment, so a value of
    ''' another type throws here. Utility is built from the stored login, so Login must be assigned
    ''' first.
    ''' </summary>
    Public Sub New(ByVal LoginValue As Object)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

#Region "StrutturaDDT"

    ''' <summary>
    ''' Maps the row the enumerator currently points at, so the caller must already have called
    ''' MoveNext. Columns are read by name from Current, so a missing column throws. Through the
    ''' Catch, the whole header then comes back as Nothing rather than partly filled.
    ''' </summary>
    Public Function RiempiStrutturaTestataDDTVendita(ByVal RigheDati As IEnumerator) As TestataDDTVendita
        Try
            Dim Testata As New TestataDDTVendita

            Testata.Chiave = RigheDati.Current("CHIAVE")
            Testata.NumeroDDT = RigheDati.Current("NUMERODDT")
            Testata.DataDDT = RigheDati.Current("DATADDT")
            Testata.IntestatarioOriginale = RigheDati.Current("INTESTATARIO")
            Testata.ClienteFatturazione = RigheDati.Current("CLIENTEFATTURAZIONE")
            Testata.Valuta = RigheDati.Current("VALUTA")
            Testata.Stampato = False
            ' Concatenating with "" turns DBNull into an empty string, so a null or blank STAMPATO
            ' keeps the False default. Any other text must be "True" or "False" in any case, or
            ' Boolean.Parse throws and the mapping returns Nothing.
            If (RigheDati.Current("STAMPATO") & "").trim <> "" Then Testata.Stampato = Boolean.Parse(RigheDati.Current("STAMPATO") & "")
            ' INVIATO gets the same DBNull-to-empty conversion before the shared converter turns
            ' the stored code into the send-state enumeration.
            Testata.Inviato = FunzioniDocumentale.ConvertiStatoInvio_DaCodice_AEnumeratore(Login, Utility, (RigheDati.Current("INVIATO") & "").ToString())
            Testata.Descrizione = ""
            Testata.Causale = RigheDati.Current("CAUSALE")
            Testata.IndirizzoAlternativo = RigheDati.Current("INDIRIZZOALTERNATIVO")
            Testata.ModalitaPagamento = RigheDati.Current("MODALITAPAGAMENTO")
            Testata.ModalitaConsegna = RigheDati.Current("MODALITACONSEGNA")
            Testata.ModalitaSpedizione = RigheDati.Current("MODALITASPEDIZIONE")
            Testata.AspettoEsterioreDeiBeni1 = RigheDati.Current("ASPETTOESTERIOREDEIBENI1")
            Testata.AspettoEsterioreDeiBeni2 = RigheDati.Current("ASPETTOESTERIOREDEIBENI2")
            ' Weight, package and pallet columns go through Decimal.Parse. One value that doesn't
            ' parse makes the whole mapping fail and return Nothing.
            Testata.PesoDerivato = Decimal.Parse(RigheDati.Current("PESODERIVATO"))
            Testata.PesoNetto = Decimal.Parse(RigheDati.Current("PESONETTO"))
            Testata.PesoLordo = Decimal.Parse(RigheDati.Current("PESOLORDO"))
            Testata.TotaleColli = Decimal.Parse(RigheDati.Current("COLLI"))
            Testata.Pallet = Decimal.Parse(RigheDati.Current("PALLET"))
            Testata.PesoPallet = Decimal.Parse(RigheDati.Current("PESOPALLET"))
            Testata.DataConsegna = RigheDati.Current("DATACONSEGNA")
            ' The billing progress code is trimmed and upper-cased, so " p" maps to Parziale. A
            ' blank, null or unknown code falls to NonIniziata, the same result as "N".
            Select Case (RigheDati.Current("AVANZAMENTOFATTURAZIONE") & "").ToString.Trim.ToUpper
                Case "N"
                    Testata.AvanzamentoFatturazione = Avanzamento.NonIniziata
                Case "P"
                    Testata.AvanzamentoFatturazione = Avanzamento.Parziale
                Case "C"
                    Testata.AvanzamentoFatturazione = Avanzamento.Completata
                Case Else
                    Testata.AvanzamentoFatturazione = Avanzamento.NonIniziata
            End Select
            Testata.ValoreFatturazione = RigheDati.Current("VALOREFATTURAZIONE")
            Testata.DataFatturazione = RigheDati.Current("DATAFATTURAZIONE")
            Testata.Magazzino = RigheDati.Current("MAGAZZINO")
            ' Only this column and DATACONSEGNAREALE are checked for DBNull. When null, the
            ' property keeps its default value instead of being assigned.
            If Not (RigheDati.Current("DATAORASPEDIZIONE") Is DBNull.Value) Then
                Testata.DataOraSpedizione = RigheDati.Current("DATAORASPEDIZIONE")
            End If
            Testata.Vettore = RigheDati.Current("VETTORE")
            Testata.Vettore2 = RigheDati.Current("VETTORE2")
            Testata.NonFattForzato = RigheDati.Current("NONFATTFORZATO")
            Testata.ContattoRifFatturazione = RigheDati.Current("CONTATTORIFFATTURAZIONE")
            Testata.ContattoRiFSpedizione = RigheDati.Current("CONTATTORIFSPEDIZIONE")
            Testata.BancaAppoggio = RigheDati.Current("BANCAAPPOGGIO")
            Testata.OrigineMerce = RigheDati.Current("ORIGINEMERCE")
            Testata.DettagliRitiro = RigheDati.Current("DETTAGLIRITIRO")
            Testata.ScontoPagamento = RigheDati.Current("SCONTOPAGAMENTO")
            Testata.BancaCliente = RigheDati.Current("BANCACLIENTE")
            Testata.TipoSped = RigheDati.Current("TIPOSPED")
            Testata.PreparatoUSer = RigheDati.Current("PREPARATOUSER")
            Testata.PreparatoData = RigheDati.Current("PREPARATODATA")
            Testata.UserCreazione = RigheDati.Current("USERCREAZIONE")
            Testata.DataCreazione = RigheDati.Current("DATACREAZIONE")
            Testata.TotaleVolume = RigheDati.Current("TOTALEVOLUME")
            Testata.InviatoDocVettore = RigheDati.Current("INVIATODOCVETTORE")
            Testata.ColliSfusi = RigheDati.Current("COLLISFUSI")
            Testata.InviatoFlusso = RigheDati.Current("INVIATOFLUSSO")
            Testata.Anno = RigheDati.Current("ANNO")
            Testata.CodContatore = RigheDati.Current("CODCONTATORE")
            Testata.VettCalc = RigheDati.Current("VETTCALC")
            ' Same null guard as the shipping date-time: a null real delivery date leaves the
            ' property at its default.
            If Not (RigheDati.Current("DATACONSEGNAREALE") Is DBNull.Value) Then
                Testata.DataConsegnaReale = RigheDati.Current("DATACONSEGNAREALE")
            End If
            Testata.TotaleVolumeTeorico = RigheDati.Current("TOTALEVOLUMETEORICO")
            Testata.Rotta = RigheDati.Current("ROTTA")
            Testata.BlkDDTInFat = RigheDati.Current("BLKDDTINFAT")
            Return Testata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Maps an address row for a DDT. It keeps the header identifiers, then three parallel groups
    ''' of key, description, street, number, town, province, postal code and country. _INT is the
    ''' document holder, _CLIEFATT the invoiced customer and _CLIESPED the shipping destination.
    ''' Each KINDI_ column feeds the matching KInd_ property. Any failure returns Nothing after
    ''' logging.
    ''' </summary>
    Private Function RiempiStrutturaIndirizzoDDTVendita(ByVal RigheDati As IEnumerator) As IndizzoDDTVendita
        Try
            Dim Destinazione As New IndizzoDDTVendita

            Destinazione.ChiaveDDT = RigheDati.Current("CHIAVEDDT")
            Destinazione.NumeroDDT = RigheDati.Current("NUMERODDT")
            Destinazione.DataDDT = RigheDati.Current("DATADDT")
            Destinazione.CodIntestatario = RigheDati.Current("CODICEINTESTATARIO")
            Destinazione.RagioneIntestatario = RigheDati.Current("RAGIONEINTESTATARIO")

            Destinazione.KInd_Int = RigheDati.Current("KINDI_INT")
            Destinazione.Desc_Int = RigheDati.Current("DESCRIZIONE_INT")
            Destinazione.Indi_Int = RigheDati.Current("INDIRIZZO_INT")
            Destinazione.Civ_Int = RigheDati.Current("CIVICO_INT")
            Destinazione.Loc_Int = RigheDati.Current("LOCALITA_INT")
            Destinazione.Prov_Int = RigheDati.Current("PROVINCIA_INT")
            Destinazione.Cap_Int = RigheDati.Current("CAP_INT")
            Destinazione.Naz_Int = RigheDati.Current("NAZIONE_INT")

            Destinazione.KInd_Fatt = RigheDati.Current("KINDI_CLIEFATT")
            Destinazione.Desc_Fatt = RigheDati.Current("DESCRIZIONE_CLIEFATT")
            Destinazione.Indi_Fatt = RigheDati.Current("INDIRIZZO_CLIEFATT")
            Destinazione.Civ_Fatt = RigheDati.Current("CIVICO_CLIEFATT")
            Destinazione.Loc_Fatt = RigheDati.Current("LOCALITA_CLIEFATT")
            Destinazione.Prov_Fatt = RigheDati.Current("PROVINCIA_CLIEFATT")
            Destinazione.Cap_Fatt = RigheDati.Current("CAP_CLIEFATT")
            Destinazione.Naz_Fatt = RigheDati.Current("NAZIONE_CLIEFATT")

            Destinazione.KInd_Sped = RigheDati.Current("KINDI_CLIESPED")
            Destinazione.Desc_Sped = RigheDati.Current("DESCRIZIONE_CLIESPED")
            Destinazione.Indi_Sped = RigheDati.Current("INDIRIZZO_CLIESPED")
            Destinazione.Civ_Sped = RigheDati.Current("CIVICO_CLIESPED")
            Destinazione.Loc_Sped = RigheDati.Current("LOCALITA_CLIESPED")
            Destinazione.Prov_Sped = RigheDati.Current("PROVINCIA_CLIESPED")
            Destinazione.Cap_Sped = RigheDati.Current("CAP_CLIESPED")
            Destinazione.Naz_Sped = RigheDati.Current("NAZIONE_CLIESPED")

            Return Destinazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Owns its connection: it opens one from Login.DBAziendaString, queries without a transaction
    ''' and closes it. A failure, including when opening, is logged and yields Nothing.
    ''' </summary>
    Public Function RecuperaTestataDDTVendita(ByVal Chiave As Integer) As TestataDDTVendita
        Dim DBAzienda As New Odbc.OdbcConnection

        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            Dim Tb As TestataDDTVendita = RecuperaTestataDDTVendita(DBAzienda, Nothing, Chiave)

            DBAzienda.Close()
            Return Tb
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' A State other than 0 means the connection is not Closed. This covers the exception
            ' path, where the Close inside the Try was never reached, and does nothing after a
            ' normal close.
            If DBAzienda.State <> 0 Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' The caller supplies an already open connection and keeps ownership of it; it is not closed
    ''' here.
    ''' </summary>
    Public Function RecuperaTestataDDTVendita(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As TestataDDTVendita
        Try
            Return RecuperaTestataDDTVendita(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Core query. The company comes from Login.Azienda as a bound parameter, while Chiave is
    ''' appended as an integer literal: Chiave 42 gives "... WHERE DITTA=? AND CHIAVE=42". When
    ''' DBdataTran is supplied, the command is enlisted in it, as ODBC requires for commands on a
    ''' connection with an open transaction.
    ''' </summary>
    Public Function RecuperaTestataDDTVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As TestataDDTVendita
        Dim DsTestata As DataSet
        Dim DaTestata As Odbc.OdbcDataAdapter
        Dim CmdTestata As Odbc.OdbcCommand

        Try
            ' Tb starts as an empty header, so a key with no matching row returns this blank
            ' object rather than Nothing. A Nothing check alone therefore does not detect "not
            ' found".
            Dim Tb As New TestataDDTVendita
            Dim SQLTestata As String = "SELECT * FROM dt_ddtven_head " & "WHERE DITTA=? AND CHIAVE=" & Chiave

            If DBdataTran Is Nothing Then
                CmdTestata = New Odbc.OdbcCommand(SQLTestata, DBdata)
            Else
                CmdTestata = New Odbc.OdbcCommand(SQLTestata, DBdata, DBdataTran)
            End If
            ' ODBC binds "?" placeholders by position and ignores the parameter name, so this
            ' single parameter fills the single "?".
            CmdTestata.Parameters.AddWithValue("@DITTA", Login.Azienda)
            DaTestata = New Odbc.OdbcDataAdapter(CmdTestata)
            DsTestata = New DataSet
            DaTestata.Fill(DsTestata)

            With DsTestata.Tables(0)
                Dim riga As IEnumerator = .Rows.GetEnumerator
                ' Each row overwrites Tb, so with several matches the last row wins. If the mapper
                ' fails on a row, it returns Nothing and Tb becomes Nothing.
                While riga.MoveNext
                    Tb = RiempiStrutturaTestataDDTVendita(riga)
                End While
            End With

            Return Tb
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses the same connection-owning pattern as the key lookup, but searches by DDT number and a
    ''' date held as an integer. It delegates to the transaction-aware overload with Nothing.
    ''' </summary>
    Public Function RecuperaTestataDDTVenditaDaNumDDT(ByVal NumDDT As String, ByVal DataDDT As Integer) As TestataDDTVendita
        Dim DBAzienda As New Odbc.OdbcConnection

        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            Dim Tb As TestataDDTVendita = RecuperaTestataDDTVenditaDaNumDDT(DBAzienda, Nothing, NumDDT, DataDDT)
            DBAzienda.Close()

            Return Tb
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Closes the connection left open when an exception skipped the Close in the Try.
            If DBAzienda.State <> 0 Then DBAzienda.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection, leaves it open and passes no transaction.
    ''' </summary>
    Public Function RecuperaTestataDDTVenditaDaNumDDT(ByRef DBdata As Odbc.OdbcConnection, ByVal NumDDT As String, ByVal DataDDT As Integer) As TestataDDTVendita
        Try
            Return RecuperaTestataDDTVenditaDaNumDDT(DBdata, Nothing, NumDDT, DataDDT)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
