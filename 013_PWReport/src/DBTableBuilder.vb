' Each public function runs one stored procedure over ODBC and returns its result set loaded into
' a DataTable, most of them typed tables from the report datasets. The constructor must run first:
' it stores the login structure, a TelnoVan helper built from that login, and two connections.
' Every query except the company master lookup goes to the data connection; that lookup uses the
' system connection. Most procedures receive the login's company code first and then a key, while
' the filter-driven reports turn a Hashtable of optional values into a fixed, ordered argument
' list. Every function catches any exception, logs it with the login's user name and returns
' Nothing instead of throwing.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Public Class DBTableBuilder

    ''' <summary>
    ''' Login data supplied by the caller. Its Azienda value becomes the first procedure argument in
    ''' nearly every query, and its Utente value tags every logged error.
    ''' </summary>
    Dim Login As StrutturaLogin

    ''' <summary>
    ''' Helper built from the same login in the constructor. This class uses it for error logging,
    ''' the date check in the shipment analysis and the boolean conversion in the commessa bill of
    ''' materials.
    ''' </summary>
    Dim Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' Connection used by every document and report procedure except the company master lookup.
    ''' Fill opens it when it is closed and closes it again afterwards, but leaves an already open
    ''' connection open, so its lifetime stays with the caller.
    ''' </summary>
    Dim DBData As OdbcConnection

    ''' <summary>
    ''' Second connection, read only by CreateDataTable_AnagraficaAzienda; no other function here
    ''' touches it.
    ''' </summary>
    Dim DBSys As OdbcConnection

    ''' <summary>
    ''' Only stores shared state and runs no query, so both connections may be passed closed. Login
    ''' is assigned before the helper is built because the helper receives that login.
    ''' </summary>
    Public Sub New(ByVal LoginValue As StrutturaLogin, ByVal _DBData As OdbcConnection, ByVal _DBSys As OdbcConnection)

        Login = LoginValue
        ' Built after Login is set, because it receives that same login structure; Nothing at this
        ' point would reach the helper.
        Utility = New TelnoVan.TelnoVan(Login)
        DBData = _DBData
        DBSys = _DBSys

    End Sub

    ''' <summary>
    ''' All single-key functions follow this pattern. ODBC binds parameters by position to the ?
    ''' markers in the call escape, not by the @ names, so the AddWithValue calls must stay in
    ''' procedure-argument order: company code first, key second. On any failure the result is
    ''' Nothing, so callers must test for it before using the table.
    ''' </summary>
    Public Function CreateDataTable_OfferteVendita(ByVal ChiaveDoc As Integer) As DataTable
        Try

            ' The braces form the ODBC call escape. The number of ? markers must equal the number
            ' of parameters added below, or execution fails and ends in the catch block.
            Dim CMD_Dati As New Odbc.OdbcCommand("{call OfferteVendita (?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            ' AddWithValue infers the ODBC type from the .NET value, so the company code binds as
            ' text and the Integer key as an integer.
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CHIAVE", ChiaveDoc)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New OfferteVendita.OfferteVenditaDataTable
            ' Fill matches result columns to the typed table's columns by name and adds any extra
            ' result columns to it. A row that breaks one of the typed table's constraints throws,
            ' and the catch below handles it like any other error.
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            ' Any exception is logged together with the user name and turned into a Nothing
            ' result; nothing is rethrown. This covers opening the connection, running the
            ' procedure and loading rows.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same company-plus-key argument pair as CreateDataTable_OfferteVendita. The rows go into the
    ''' NoteDoc table of the OfferteVendita dataset instead of the offer table.
    ''' </summary>
    Public Function CreateDataTable_NoteOfferteVendita(ByVal ChiaveDoc As Integer) As DataTable
        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call NoteOfferteVendita (?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CHIAVE", ChiaveDoc)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New OfferteVendita.NoteDocDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same two arguments again, this time through NoteRigheOfferteVendita into the NoteRiga table.
    ''' Each of the three offer queries fetches its own rows, so a report needing all three makes
    ''' three calls with the same key.
    ''' </summary>
    Public Function CreateDataTable_NoteRigheOfferteVendita(ByVal ChiaveDoc As Integer) As DataTable
        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call NoteRigheOfferteVendita (?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CHIAVE", ChiaveDoc)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New OfferteVendita.NoteRigaDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The function name is singular, but the procedure called is OrdiniVendita. The key is bound
    ''' unchanged as an Integer parameter.
    ''' </summary>
    Public Function CreateDataTable_OrdineVendita(ByVal ChiaveDoc As Integer) As DataTable
        Try

            ' Only the procedure name and the typed table differ from the offer queries; argument
            ' order and error handling are the same.
            Dim CMD_Dati As New Odbc.OdbcCommand("{call OrdiniVendita (?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CHIAVE", ChiaveDoc)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New OrdiniVendita.OrdiniVenditaDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The notes for the sales order come from NoteOrdiniVendita, loaded into the NoteDoc table of
    ''' the OrdiniVendita dataset, which is separate from the offer dataset's NoteDoc table.
    ''' </summary>
    Public Function CreateDataTable_NoteOrdineVendita(ByVal ChiaveDoc As Integer) As DataTable
        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call NoteOrdiniVendita (?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CHIAVE", ChiaveDoc)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New OrdiniVendita.NoteDocDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Row-level notes for the sales order, bound in the same company-then-key order as its sibling
    ''' functions.
    ''' </summary>
    Public Function CreateDataTable_NoteRigheOrdineVendita(ByVal ChiaveDoc As Integer) As DataTable
        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call NoteRigheOrdiniVendita (?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CHIAVE", ChiaveDoc)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New OrdiniVendita.NoteRigaDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Only the document key is used here. Packaging for a single setup is fetched through
    ''' CreateDataTable_AllVendita_Imballi, which takes a setup key instead.
    ''' </summary>
    Public Function CreateDataTable_AllVendita(ByVal ChiaveDoc As Integer) As DataTable
        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call ALLVendita (?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CHIAVE", ChiaveDoc)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            ' The result rows go into the AllVen table of the Allestimenti dataset.
            Dim dt As New Allestimenti.AllVenDataTable

            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' This procedure takes a single argument, the setup key, with no company code. The call escape
    ''' therefore has one ? marker, and exactly one parameter must be added.
    ''' </summary>
    Public Function CreateDataTable_AllVendita_Imballi(ByVal ChiaveAll As Integer) As DataTable
        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call ImballiAllestimento (?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            ' Only argument. Adding the company code here would leave one more parameter than
            ' markers.
            CMD_Dati.Parameters.AddWithValue("@_CHIAVEALLESTIMENTO", ChiaveAll)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)

            Dim dt As New Allestimenti.IMBALLIDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Takes a setup key like the packaging query, but also sends the company code first, so this
    ''' call has two markers.
    ''' </summary>
    Public Function CreateDataTable_AllVendita_NoteTestata(ByVal ChiaveAll As Integer) As DataTable
        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call NoteAllestimentiVendita (?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CHIAVE", ChiaveAll)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)

            ' Rows are loaded into the IMBALLI typed table, the same type the packaging query
            ' returns. Result columns that table lacks are appended to it by Fill.
            Dim dt As New Allestimenti.IMBALLIDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' The delivery-note query follows the single-key pattern. It fills the Dati table of the
    ''' DDTVendita dataset.
    ''' </summary>
    Public Function CreateDataTable_DDTVendita(ByVal ChiaveDoc As Integer) As DataTable
        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call DDTVendita (?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CHIAVE", ChiaveDoc)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New DDTVendita.DatiDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The sales invoice rows come from FATVendita and go into the Dati table of the FattureVendita
    ''' dataset.
    ''' </summary>
    Public Function CreateDataTable_FatVendita(ByVal ChiaveDoc As Integer) As DataTable
        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call FATVendita (?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CHIAVE", ChiaveDoc)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New FattureVendita.DatiDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Down-payment invoices use the same FattureVendita dataset as sales invoices, but a separate
    ''' FatturaAcconto table.
    ''' </summary>
    Public Function CreateDataTable_FattureAcconto(ByVal ChiaveDoc As Integer) As DataTable
        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call FattureAcconto (?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CHIAVE", ChiaveDoc)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New FattureVendita.FatturaAccontoDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Pro forma invoices have a dataset of their own, FattureProforma, whose Dati table receives
    ''' the rows.
    ''' </summary>
    Public Function CreateDataTable_FatturaProforma(ByVal ChiaveDoc As Integer) As DataTable
        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call FattureProforma (?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CHIAVE", ChiaveDoc)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New FattureProforma.DatiDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Packing list detail rows go into the PklistDettRows table; the key is a document key like
    ''' the other single-key queries.
    ''' </summary>
    Public Function CreateDataTable_PackingList(ByVal ChiaveDoc As Integer) As DataTable

        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call PackingList (?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CHIAVE", ChiaveDoc)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New PackingList.PklistDettRowsDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Claim-label data for an order group is fetched with the usual company-and-key pair and
    ''' loaded into the Prodotti table of its dataset.
    ''' </summary>
    Public Function CreateDataTable_ReclamoGruppoOrdine(ByVal ChiaveDoc As Integer) As DataTable

        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call EtichReclamoGruppoOrdine (?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CHIAVE", ChiaveDoc)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New EtichReclamoGruppoOrdine.ProdottiDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' The commercial returns procedure is named RESCommerciali, while the function and table use
    ''' the ResoCom name.
    ''' </summary>
    Public Function CreateDataTable_ResoCom(ByVal ChiaveDoc As Integer) As DataTable
        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call RESCommerciali (?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CHIAVE", ChiaveDoc)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New ResoCom.ResoComDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Supplier orders fill the Dati table of the OrdFornitore dataset. The subcontracting order
    ''' below reuses that same table type.
    ''' </summary>
    Public Function CreateDataTable_OrdineFornitore(ByVal ChiaveDoc As Integer) As DataTable
        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call OrdFornitore (?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CHIAVE", ChiaveDoc)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New OrdFornitore.DatiDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike the typed queries, this one fills a plain DataTable, so its columns and their types
    ''' come entirely from the procedure's result set.
    ''' </summary>
    Public Function CreateDataTable_NoteOrdineFornitore(ByVal ChiaveDoc As Integer) As DataTable
        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call NoteOrdineFornitore (?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CHIAVE", ChiaveDoc)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New DataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Also returns an untyped DataTable. Callers read its columns by the names the procedure
    ''' returns.
    ''' </summary>
    Public Function CreateDataTable_NoteRigheOrdineFornitore(ByVal ChiaveDoc As Integer) As DataTable
        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call NoteRigheOrdineFornitore (?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CHIAVE", ChiaveDoc)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New DataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The subcontracting order procedure differs from the supplier one, but its rows load into the
    ''' same OrdFornitore Dati table type, so both report layouts see that schema.
    ''' </summary>
    Public Function CreateDataTable_OrdineContolavoro(ByVal ChiaveDoc As Integer) As DataTable
        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call OrdContoLavoro (?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CHIAVE", ChiaveDoc)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New OrdFornitore.DatiDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Transport delivery notes go into a table whose generated type name starts with an
    ''' underscore; the name is used as it stands.
    ''' </summary>
    Public Function CreateDataTable_DDTTrasporto(ByVal ChiaveDoc As Integer) As DataTable
        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call DDTTrasporto (?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CHIAVE", ChiaveDoc)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New DDTTrasporto._DDTTrasportoDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The entity code is a String, bound as text in the second position; a Nothing code is passed
    ''' to AddWithValue as is.
    ''' </summary>
    Public Function CreateDataTable_Entita(ByVal CodiceElemento As String) As DataTable
        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call AnagraficaEntita (?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CODICE", CodiceElemento)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New Anagrafiche.EntitaDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function CreateDataTable_EntitaIndirizzi(ByVal Codice As Integer) As DataTable
        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call AnagraficaEntitaIndirizzi (?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CODICE", Codice)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New Anagrafiche.IndirizzoEntitaDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Time-sheet data for one key, loaded into the Rapportino table. Its materials come from
    ''' CreateDataTable_MatRapportino with the same kind of key.
    ''' </summary>
    Public Function CreateDataTable_Rapportino(ByVal Chiave As Integer) As DataTable
        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call Rapportino(?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CHIAVE", Chiave)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New Rapportini.RapportinoDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    Public Function CreateDataTable_MatRapportino(ByVal ChiaveRapp As Integer) As DataTable
        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call MatRapportino(?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CHIAVERAPP", ChiaveRapp)

            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New Rapportini.MatRapportinoDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the eight arguments of ElencoCespiti from optional filters. For each text filter, a
    ''' missing key or a value that is empty or spaces only after trimming sends DBNull. Otherwise
    ''' the original hashtable value is sent untrimmed, so ' M01 ' goes through with its spaces. The
    ''' year filter differs: blank or missing sends the current year.
    ''' </summary>
    Public Function CreateDataTable_ElencoCespiti(ByVal HashFiltriAgg As Hashtable) As DataTable
        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call ElencoCespiti (?,?,?,?,?,?,?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            ' Both branches must add the same seven parameters after the company code and in the
            ' same order, because ODBC binds them by position to the eight markers.
            If Not HashFiltriAgg Is Nothing Then

                If HashFiltriAgg.ContainsKey("filtromagazzino") Then
                    ' Appending an empty string turns a Nothing value into text, so Trim never
                    ' runs on null. A value of '   ' counts as blank and becomes DBNull.
                    If (HashFiltriAgg("filtromagazzino") & "").trim() <> "" Then
                        CMD_Dati.Parameters.AddWithValue("@_MAGAZZINO", HashFiltriAgg("filtromagazzino"))
                    Else
                        CMD_Dati.Parameters.AddWithValue("@_MAGAZZINO", DBNull.Value)
                    End If
                Else
                    CMD_Dati.Parameters.AddWithValue("@_MAGAZZINO", DBNull.Value)
                End If

                ' Same blank-to-DBNull rule for the accounting category, second filter in
                ' positional order.
                If HashFiltriAgg.ContainsKey("filtrocategoriacontabile") Then
                    If (HashFiltriAgg("filtrocategoriacontabile") & "").trim() <> "" Then
                        CMD_Dati.Parameters.AddWithValue("@_CATEGORIACONTABILE", HashFiltriAgg("filtrocategoriacontabile"))
                    Else
                        CMD_Dati.Parameters.AddWithValue("@_CATEGORIACONTABILE", DBNull.Value)
                    End If
                Else
                    CMD_Dati.Parameters.AddWithValue("@_CATEGORIACONTABILE", DBNull.Value)
                End If

                ' The asset code filter binds third, under the @_CODICE name.
                If HashFiltriAgg.ContainsKey("filtrocodicecespite") Then
                    If (HashFiltriAgg("filtrocodicecespite") & "").trim() <> "" Then
                        CMD_Dati.Parameters.AddWithValue("@_CODICE", HashFiltriAgg("filtrocodicecespite"))
                    Else
                        CMD_Dati.Parameters.AddWithValue("@_CODICE", DBNull.Value)
                    End If
                Else
                    CMD_Dati.Parameters.AddWithValue("@_CODICE", DBNull.Value)
                End If

                ' Default pick-up warehouse filter, fourth in positional order and under the same
                ' rule.
                If HashFiltriAgg.ContainsKey("filtromagapreldefault") Then
                    If (HashFiltriAgg("filtromagapreldefault") & "").trim() <> "" Then
                        CMD_Dati.Parameters.AddWithValue("@_MAGPRELIEVODEFAULT", HashFiltriAgg("filtromagapreldefault"))
                    Else
                        CMD_Dati.Parameters.AddWithValue("@_MAGPRELIEVODEFAULT", DBNull.Value)
                    End If
                Else
                    CMD_Dati.Parameters.AddWithValue("@_MAGPRELIEVODEFAULT", DBNull.Value)
                End If

                ' The capitalised flag is passed as the raw hashtable value when not blank; no
                ' conversion to a number or boolean is done here.
                If HashFiltriAgg.ContainsKey("filtrocapitalizzato") Then
                    If (HashFiltriAgg("filtrocapitalizzato") & "").trim() <> "" Then
                        CMD_Dati.Parameters.AddWithValue("@_CAPITALIZZATO", HashFiltriAgg("filtrocapitalizzato"))
                    Else
                        CMD_Dati.Parameters.AddWithValue("@_CAPITALIZZATO", DBNull.Value)
                    End If
                Else
                    CMD_Dati.Parameters.AddWithValue("@_CAPITALIZZATO", DBNull.Value)
                End If

                ' Disposed-asset flag, sixth filter, handled exactly like the capitalised flag.
                If HashFiltriAgg.ContainsKey("filtroalienato") Then
                    If (HashFiltriAgg("filtroalienato") & "").trim() <> "" Then
                        CMD_Dati.Parameters.AddWithValue("@_ALIENATO", HashFiltriAgg("filtroalienato"))
                    Else
                        CMD_Dati.Parameters.AddWithValue("@_ALIENATO", DBNull.Value)
                    End If
                Else
                    CMD_Dati.Parameters.AddWithValue("@_ALIENATO", DBNull.Value)
                End If

                ' Unlike the other filters, a blank year never becomes DBNull. With no usable
                ' year, DateTime.Today.Year is sent, so the procedure always receives a year: a
                ' call made during 2030 with '' sends 2030.
                If HashFiltriAgg.ContainsKey("filtroanno") Then
                    If (HashFiltriAgg("filtroanno") & "").trim() <> "" Then
                        CMD_Dati.Parameters.AddWithValue("@_ANNOFILTRO", HashFiltriAgg("filtroanno"))
                    Else
                        CMD_Dati.Parameters.AddWithValue("@_ANNOFILTRO", DateTime.Today.Year)
                    End If
                Else
                    CMD_Dati.Parameters.AddWithValue("@_ANNOFILTRO", DateTime.Today.Year)
                End If

            Else
                CMD_Dati.Parameters.AddWithValue("@_MAGAZZINO", DBNull.Value)
                CMD_Dati.Parameters.AddWithValue("@_CATEGORIACONTABILE", DBNull.Value)
                CMD_Dati.Parameters.AddWithValue("@_CODICE", DBNull.Value)
                CMD_Dati.Parameters.AddWithValue("@_MAGPRELIEVODEFAULT", DBNull.Value)
                CMD_Dati.Parameters.AddWithValue("@_CAPITALIZZATO", DBNull.Value)
                CMD_Dati.Parameters.AddWithValue("@_ALIENATO", DBNull.Value)
                CMD_Dati.Parameters.AddWithValue("@_ANNOFILTRO", DateTime.Today.Year)
            End If

            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            ' The asset rows go into the Listino typed table, and any result columns it lacks are
            ' added by Fill.
            Dim dt As New Listino.ListinoDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Sends eleven arguments: company, key and nine filters. Defaults differ by filter. Validity
    ''' and the PMV key fall back to 0, product and brand to an empty string, and the five
    ''' classification filters to DBNull when missing or blank.
    ''' </summary>
    Public Function CreateDataTable_Listino(ByVal ChiaveDoc As Integer, ByVal HashFiltriAgg As Hashtable) As DataTable
        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call Listino (?,?,?,?,?,?,?,?,?,?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CHIAVE", ChiaveDoc)
            ' Both branches must add nine parameters after the key, in the same order, to match
            ' the eleven markers.
            If Not HashFiltriAgg Is Nothing Then
                If HashFiltriAgg.ContainsKey("cercavalidita") Then
                    ' The validity value is sent exactly as stored, with no trim or blank check.
                    ' An empty string present under the key is therefore sent as '' rather than 0.
                    CMD_Dati.Parameters.AddWithValue("@_VALIDITA", HashFiltriAgg("cercavalidita"))
                Else
                    CMD_Dati.Parameters.AddWithValue("@_VALIDITA", 0)
                End If

                If HashFiltriAgg.ContainsKey("chiavelistinopmv") Then
                    ' When present, the PMV key is sent as trimmed text; when absent, as the
                    ' Integer 0. The parameter type inferred by AddWithValue therefore differs
                    ' between the two cases.
                    CMD_Dati.Parameters.AddWithValue("@_CHIAVEPMV", (HashFiltriAgg("chiavelistinopmv") & "").Trim)
                Else
                    CMD_Dati.Parameters.AddWithValue("@_CHIAVEPMV", 0)
                End If

                If HashFiltriAgg.ContainsKey("cercaprodotto") Then
                    ' Product and brand are always sent as trimmed strings. A missing key and a
                    ' blank value both end up as ''.
                    CMD_Dati.Parameters.AddWithValue("@_PRODOTTO", (HashFiltriAgg("cercaprodotto") & "").Trim)
                Else
                    CMD_Dati.Parameters.AddWithValue("@_PRODOTTO", "")
                End If

                If HashFiltriAgg.ContainsKey("cercamarca") Then
                    CMD_Dati.Parameters.AddWithValue("@_MARCA", (HashFiltriAgg("cercamarca") & "").Trim)
                Else
                    CMD_Dati.Parameters.AddWithValue("@_MARCA", "")
                End If
                'cercafamiglia
                If HashFiltriAgg.ContainsKey("cercafamiglia") Then
                    ' Classification filters follow the blank-to-DBNull rule. A non-blank value is
                    ' passed untrimmed, so ' F1' stays ' F1'.
                    If (HashFiltriAgg("cercafamiglia") & "").Trim <> "" Then
                        CMD_Dati.Parameters.AddWithValue("@_FAMIGLIA", HashFiltriAgg("cercafamiglia"))
                    Else
                        CMD_Dati.Parameters.AddWithValue("@_FAMIGLIA", DBNull.Value)
                    End If
                Else
                    CMD_Dati.Parameters.AddWithValue("@_FAMIGLIA", DBNull.Value)
                End If

                ' Macro-family filter, sixth argument, under the same blank-to-DBNull rule as the
                ' family.
                If HashFiltriAgg.ContainsKey("cercamacrofamiglia") Then
                    If (HashFiltriAgg("cercamacrofamiglia") & "").Trim <> "" Then
                        CMD_Dati.Parameters.AddWithValue("@_MACROFAM", HashFiltriAgg("cercamacrofamiglia"))
                    Else
                        CMD_Dati.Parameters.AddWithValue("@_MACROFAM", DBNull.Value)
                    End If
                Else
                    CMD_Dati.Parameters.AddWithValue("@_MACROFAM", DBNull.Value)
                End If

                ' Group and subgroup filters follow, in that order; the procedure receives them at
                ' the ninth and tenth markers.
                If HashFiltriAgg.ContainsKey("cercagruppo") Then
                    If (HashFiltriAgg("cercagruppo") & "").Trim <> "" Then
                        CMD_Dati.Parameters.AddWithValue("@_GRUPPO", HashFiltriAgg("cercagruppo"))
                    Else
                        CMD_Dati.Parameters.AddWithValue("@_GRUPPO", DBNull.Value)
                    End If
                Else
                    CMD_Dati.Parameters.AddWithValue("@_GRUPPO", DBNull.Value)
                End If

                If HashFiltriAgg.ContainsKey("cercasottogruppo") Then
                    If (HashFiltriAgg("cercasottogruppo") & "").Trim <> "" Then
                        CMD_Dati.Parameters.AddWithValue("@_SOTTOGRUPPO", HashFiltriAgg("cercasottogruppo"))
                    Else
                        CMD_Dati.Parameters.AddWithValue("@_SOTTOGRUPPO", DBNull.Value)
                    End If
                Else
                    CMD_Dati.Parameters.AddWithValue("@_SOTTOGRUPPO", DBNull.Value)
                End If

                ' Product class filter, last of the eleven arguments.
                If HashFiltriAgg.ContainsKey("cercaclassemerc") Then
                    If (HashFiltriAgg("cercaclassemerc") & "").Trim <> "" Then
                        CMD_Dati.Parameters.AddWithValue("@_CLASSEMERC", HashFiltriAgg("cercaclassemerc"))
                    Else
                        CMD_Dati.Parameters.AddWithValue("@_CLASSEMERC", DBNull.Value)
                    End If
                Else
                    CMD_Dati.Parameters.AddWithValue("@_CLASSEMERC", DBNull.Value)
                End If

            Else
                ' With no filter table, every filter takes the same default a missing key would
                ' give, in the same order.
                CMD_Dati.Parameters.AddWithValue("@_VALIDITA", 0)
                CMD_Dati.Parameters.AddWithValue("@_CHIAVEPMV", 0)
                CMD_Dati.Parameters.AddWithValue("@_PRODOTTO", "")
                CMD_Dati.Parameters.AddWithValue("@_MARCA", "")
                CMD_Dati.Parameters.AddWithValue("@_FAMIGLIA", DBNull.Value)
                CMD_Dati.Parameters.AddWithValue("@_MACROFAM", DBNull.Value)
                CMD_Dati.Parameters.AddWithValue("@_GRUPPO", DBNull.Value)
                CMD_Dati.Parameters.AddWithValue("@_SOTTOGRUPPO", DBNull.Value)
                CMD_Dati.Parameters.AddWithValue("@_CLASSEMERC", DBNull.Value)
            End If
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New Listino.ListinoDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds sixteen arguments from shipment filters. Only the ship date is checked for format.
    ''' The status, product, customer, order number and order reason go through as trimmed strings
    ''' defaulting to ''. The four request and confirmation date bounds default to 0, and the five
    ''' lookup codes to ''.
    ''' </summary>
    Public Function CreateDataTable_AnalisiSpedizioni(ByVal HashFiltriAgg As Hashtable) As DataTable
        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call AnalisiSpedizioni (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            If Not HashFiltriAgg Is Nothing Then

                If HashFiltriAgg.ContainsKey("dataspedizione") Then
                    ' The trimmed text is checked with Utility.IsDate, but on success the original
                    ' untrimmed value is sent. Text the check rejects, such as 'abc', is replaced
                    ' by 0, the same as a missing key.
                    If Utility.IsDate((HashFiltriAgg("dataspedizione") & "").trim) Then
                        CMD_Dati.Parameters.AddWithValue("@_DATASPEDIZIONE", HashFiltriAgg("dataspedizione"))
                    Else
                        CMD_Dati.Parameters.AddWithValue("@_DATASPEDIZIONE", 0)
                    End If
                Else
                    CMD_Dati.Parameters.AddWithValue("@_DATASPEDIZIONE", 0)
                End If

                If HashFiltriAgg.ContainsKey("statospedizione") Then
                    ' The statospedizione filter feeds the @_RITARDO argument; its value is
                    ' trimmed but not validated here.
                    CMD_Dati.Parameters.AddWithValue("@_RITARDO", (HashFiltriAgg("statospedizione") & "").Trim)
                Else
                    CMD_Dati.Parameters.AddWithValue("@_RITARDO", "")
                End If

                ' Product, customer, order number and order reason keys are all read the same way:
                ' trimmed text when present, '' when absent.
                If HashFiltriAgg.ContainsKey("cercaprodotto") Then
                    CMD_Dati.Parameters.AddWithValue("@_CODICEPRODOTTO", (HashFiltriAgg("cercaprodotto") & "").Trim)
                Else
                    CMD_Dati.Parameters.AddWithValue("@_CODICEPRODOTTO", "")
                End If

                If HashFiltriAgg.ContainsKey("cercacliente") Then
                    CMD_Dati.Parameters.AddWithValue("@_CODICECLIENTE", (HashFiltriAgg("cercacliente") & "").Trim)
                Else
                    CMD_Dati.Parameters.AddWithValue("@_CODICECLIENTE", "")
                End If

                If HashFiltriAgg.ContainsKey("cercanumeroordine") Then
                    CMD_Dati.Parameters.AddWithValue("@_NUMEROORDINE", (HashFiltriAgg("cercanumeroordine") & "").Trim)
                Else
                    CMD_Dati.Parameters.AddWithValue("@_NUMEROORDINE", "")
                End If

                If HashFiltriAgg.ContainsKey("cercacausale") Then
                    CMD_Dati.Parameters.AddWithValue("@_CAUSALEORDINE", (HashFiltriAgg("cercacausale") & "").Trim)
                Else
                    CMD_Dati.Parameters.AddWithValue("@_CAUSALEORDINE", "")
                End If

                ' Present keys give trimmed text and missing keys give the Integer 0. The text is
                ' not checked, so '' present under the key is sent as '' rather than 0, and a
                ' non-date string reaches the procedure as is.
                CMD_Dati.Parameters.AddWithValue("@_CERCADATARICHDA", If(HashFiltriAgg.ContainsKey("cercadatarichda"), (HashFiltriAgg("cercadatarichda") & "").Trim, 0))
                CMD_Dati.Parameters.AddWithValue("@_CERCADATARICHA", If(HashFiltriAgg.ContainsKey("cercadataricha"), (HashFiltriAgg("cercadataricha") & "").Trim, 0))
                CMD_Dati.Parameters.AddWithValue("@_CERCADATACONFDA", If(HashFiltriAgg.ContainsKey("cercadataconfda"), (HashFiltriAgg("cercadataconfda") & "").Trim, 0))
                CMD_Dati.Parameters.AddWithValue("@_CERCADATACONFA", If(HashFiltriAgg.ContainsKey("cercadataconfa"), (HashFiltriAgg("cercadataconfa") & "").Trim, 0))

                ' The five lookup codes default to an empty string. The last key is read as
                ' 'finmodsped', so callers must put that exact key in the hashtable.
                CMD_Dati.Parameters.AddWithValue("@_FINDLOCEST", If(HashFiltriAgg.ContainsKey("findlocest"), (HashFiltriAgg("findlocest") & "").Trim, ""))
                CMD_Dati.Parameters.AddWithValue("@_FINDNAZIONE", If(HashFiltriAgg.ContainsKey("findnazione"), (HashFiltriAgg("findnazione") & "").Trim, ""))
                CMD_Dati.Parameters.AddWithValue("@_FINDMODPAG", If(HashFiltriAgg.ContainsKey("findmodpag"), (HashFiltriAgg("findmodpag") & "").Trim, ""))
                CMD_Dati.Parameters.AddWithValue("@_FINDMODCON", If(HashFiltriAgg.ContainsKey("findmodcon"), (HashFiltriAgg("findmodcon") & "").Trim, ""))
                CMD_Dati.Parameters.AddWithValue("@_FINMODSPED", If(HashFiltriAgg.ContainsKey("finmodsped"), (HashFiltriAgg("finmodsped") & "").Trim, ""))

            Else
                ' With no filter table, the defaults match the missing-key case: 0 for the ship
                ' date and the four bounds, '' for the text filters.
                CMD_Dati.Parameters.AddWithValue("@_DATASPEDIZIONE", 0)
                CMD_Dati.Parameters.AddWithValue("@_RITARDO", "")
                CMD_Dati.Parameters.AddWithValue("@_CODICEPRODOTTO", "")
                CMD_Dati.Parameters.AddWithValue("@_CODICECLIENTE", "")
                CMD_Dati.Parameters.AddWithValue("@_NUMEROORDINE", "")
                CMD_Dati.Parameters.AddWithValue("@_CAUSALEORDINE", "")
                CMD_Dati.Parameters.AddWithValue("@_CERCADATARICHDA", 0)
                CMD_Dati.Parameters.AddWithValue("@_CERCADATARICHA", 0)
                CMD_Dati.Parameters.AddWithValue("@_CERCADATACONFDA", 0)
                CMD_Dati.Parameters.AddWithValue("@_CERCADATACONFA", 0)

                CMD_Dati.Parameters.AddWithValue("@_FINDLOCEST", "")
                CMD_Dati.Parameters.AddWithValue("@_FINDNAZIONE", "")
                CMD_Dati.Parameters.AddWithValue("@_FINDMODPAG", "")
                CMD_Dati.Parameters.AddWithValue("@_FINDMODCON", "")
                CMD_Dati.Parameters.AddWithValue("@_FINMODSPED", "")
            End If

            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            ' The shipment rows go into the AnalisiSpedizioni typed table, the same type the
            ' reminder list below also fills.
            Dim dt As New AnalisiSpedizioni.AnalisiSpedizioniDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' The production order bill of materials is read with the company code and the order key; rows
    ''' go into the DistintaOrdPrz table.
    ''' </summary>
    Public Function CreateDataTable_DistintaOrdineProduzione(ByVal ChiaveOrdine As Integer) As DataTable

        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call DistintaOrdineProduzione (?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CHIAVE", ChiaveOrdine)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New DistintaOrdPrz.DistintaOrdPrzDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Sends twenty arguments: company, list key and eighteen filters. A Nothing hashtable is
    ''' replaced with an empty one, so each filter takes its default through the same expressions
    ''' and no separate fallback branch is needed.
    ''' </summary>
    Public Function CreateDataTable_ListaRichiamo(ByVal ChiaveDoc As Integer, ByVal HashFiltriAgg As Hashtable) As DataTable
        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call ListaRichiamo(?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            ' The list key binds second; every filter after it relies on its position, not its @
            ' name.
            CMD_Dati.Parameters.AddWithValue("@_CHIAVELISTA", ChiaveDoc)

            ' Add all of the filters to the Query as Defined
            If HashFiltriAgg Is Nothing Then HashFiltriAgg = New Hashtable
            ' Text filters are trimmed strings defaulting to ''. The two integer filters that
            ' follow parse the text and fall back to 999 when it is absent or not a whole number:
            ' '2' gives 2 and 'x' gives 999. Each accepted value is parsed twice, once by TryParse
            ' and once by Parse.
            CMD_Dati.Parameters.AddWithValue("@_CERCANOTA", If(HashFiltriAgg.ContainsKey("cercanota"), (HashFiltriAgg("cercanota") & "").Trim, ""))

            ' must make an assignment to an int on 'cercapriorita'
            CMD_Dati.Parameters.AddWithValue("@_CERCAPRIORITA", If(HashFiltriAgg.ContainsKey("cercapriorita"), If(Integer.TryParse(HashFiltriAgg("cercapriorita") & "", 0), Integer.Parse(HashFiltriAgg("cercapriorita") & ""), 999), 999))

            ' 'cercatipoimpegno' must be int
            CMD_Dati.Parameters.AddWithValue("@_CERCATIPOIMPEGNO", If(HashFiltriAgg.ContainsKey("cercatipoimpegno"), If(Integer.TryParse(HashFiltriAgg("cercatipoimpegno") & "", 0), Integer.Parse(HashFiltriAgg("cercatipoimpegno") & ""), 999), 999))

            ' The product and requirement filters are sent as trimmed text, with '' meaning no
            ' value.
            CMD_Dati.Parameters.AddWithValue("@_CERCAPRODOTTO", If(HashFiltriAgg.ContainsKey("cercaprodotto"), (HashFiltriAgg("cercaprodotto") & "").Trim, ""))
            CMD_Dati.Parameters.AddWithValue("@_CERCAFABBISOGNO", If(HashFiltriAgg.ContainsKey("cercafabbisogno"), (HashFiltriAgg("cercafabbisogno") & "").Trim, ""))
            ' Internal and external stock filters are sent as trimmed text with no numeric check,
            ' so '5,5' reaches the procedure unchanged.
            CMD_Dati.Parameters.AddWithValue("@_CERCAGIACINTERNA", If(HashFiltriAgg.ContainsKey("cercagiacinterna"), (HashFiltriAgg("cercagiacinterna") & "").Trim, ""))
            CMD_Dati.Parameters.AddWithValue("@_CERCAGIACESTERNA", If(HashFiltriAgg.ContainsKey("cercagiacesterna"), (HashFiltriAgg("cercagiacesterna") & "").Trim, ""))
            CMD_Dati.Parameters.AddWithValue("@_CERCAMANCANTE", If(HashFiltriAgg.ContainsKey("cercamancante"), (HashFiltriAgg("cercamancante") & "").Trim, ""))
            CMD_Dati.Parameters.AddWithValue("@_CERCADAPREL", If(HashFiltriAgg.ContainsKey("cercadaprel"), (HashFiltriAgg("cercadaprel") & "").Trim, ""))
            CMD_Dati.Parameters.AddWithValue("@_CERCAGIACCO", If(HashFiltriAgg.ContainsKey("cercagiacco"), (HashFiltriAgg("cercagiacco") & "").Trim, ""))
            CMD_Dati.Parameters.AddWithValue("@_CERCAFABBINTERNI", If(HashFiltriAgg.ContainsKey("cercafabbinterni"), (HashFiltriAgg("cercafabbinterni") & "").Trim, ""))
            CMD_Dati.Parameters.AddWithValue("@_CERCAFABBESTERNI", If(HashFiltriAgg.ContainsKey("cercafabbesterni"), (HashFiltriAgg("cercafabbesterni") & "").Trim, ""))

            ' Internal and external warehouse codes are trimmed strings; both must be added after
            ' the requirement filters to keep positions aligned.
            CMD_Dati.Parameters.AddWithValue("@_CERCAMAGAINTERNO", If(HashFiltriAgg.ContainsKey("cercamagainterno"), (HashFiltriAgg("cercamagainterno") & "").Trim, ""))
            CMD_Dati.Parameters.AddWithValue("@_CERCAMAGAESTERNO", If(HashFiltriAgg.ContainsKey("cercamagaesterno"), (HashFiltriAgg("cercamagaesterno") & "").Trim, ""))

            ' The date bounds use TryParse, which accepts surrounding spaces and a sign. ' 12345 '
            ' gives 12345, while '', 'abc' or a value beyond Integer range give 0, as does a
            ' missing key.
            CMD_Dati.Parameters.AddWithValue("@_CERCADATASCADINIZIO", If(HashFiltriAgg.ContainsKey("cercadatascadinizio"), If(Integer.TryParse(HashFiltriAgg("cercadatascadinizio") & "", 0), Integer.Parse(HashFiltriAgg("cercadatascadinizio") & ""), 0), 0))
            CMD_Dati.Parameters.AddWithValue("@_CERCADATASCADFINE", If(HashFiltriAgg.ContainsKey("cercadatascadfine"), If(Integer.TryParse(HashFiltriAgg("cercadatascadfine") & "", 0), Integer.Parse(HashFiltriAgg("cercadatascadfine") & ""), 0), 0))

            ' The orders and holder filters are the nineteenth and twentieth arguments, the last
            ' markers of the call.
            CMD_Dati.Parameters.AddWithValue("@_CERCAORDINI", If(HashFiltriAgg.ContainsKey("cercaordini"), (HashFiltriAgg("cercaordini") & "").Trim, ""))
            ' cercaintestatario
            CMD_Dati.Parameters.AddWithValue("@_CERCAINTESTATARIO", If(HashFiltriAgg.ContainsKey("cercaintestatario"), (HashFiltriAgg("cercaintestatario") & "").Trim, ""))


            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            ' The rows load into the AnalisiSpedizioni typed table, and result columns it lacks
            ' are added by Fill.
            Dim dt As New AnalisiSpedizioni.AnalisiSpedizioniDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' The production order header is loaded into the OrdineProduzione table of the OrdProduzione
    ''' dataset.
    ''' </summary>
    Public Function CreateDataTable_OrdineProduzione(ByVal ChiaveOrdine As Integer) As DataTable

        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call OrdineProduzione (?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CHIAVE", ChiaveOrdine)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New OrdProduzione.OrdineProduzioneDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Production specifications go into the DatiSpcifiche table; the type name is used as spelled.
    ''' </summary>
    Public Function CreateDataTable_SpecificheOrdineProduzione(ByVal ChiaveOrdine As Integer) As DataTable

        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call SpecificheProduzione (?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CHIAVE", ChiaveOrdine)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New OrdProduzione.DatiSpcificheDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Production order notes load into the same DatiSpcifiche table type as the specifications.
    ''' Columns the procedure returns beyond that schema are added by Fill.
    ''' </summary>
    Public Function CreateDataTable_NoteOrdineProduzione(ByVal ChiaveOrdine As Integer) As DataTable

        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call NoteOrdProduzione (?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CHIAVE", ChiaveOrdine)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New OrdProduzione.DatiSpcificheDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Phase data for a production order comes from OrdPrzFase and is also loaded into a
    ''' DatiSpcifiche table.
    ''' </summary>
    Public Function CreateDataTable_DatiFase(ByVal ChiaveOrdine As Integer) As DataTable

        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call OrdPrzFase (?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CHIAVE", ChiaveOrdine)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New OrdProduzione.DatiSpcificheDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The packaging rows for a production order go into the Imballi table of the DistintaOrdPrz
    ''' dataset, the bill of materials dataset.
    ''' </summary>
    Public Function CreateDataTable_ImballiOrdineProduzione(ByVal ChiaveOrdine As Integer) As DataTable

        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call ImballiOrdineProduzione (?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CHIAVE", ChiaveOrdine)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New DistintaOrdPrz.ImballiDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up a company's master record, by default the logged-in one. Only Nothing triggers the
    ''' default: an empty string is sent as ''.
    ''' </summary>
    Public Function CreateDataTable_AnagraficaAzienda(Optional ByVal CodiceAzienda As String = Nothing) As DataTable
        Try

            If CodiceAzienda Is Nothing Then
                ' A caller can ask for another company by passing its code; leaving the argument
                ' out uses Login.Azienda.
                CodiceAzienda = Login.Azienda
            End If

            ' The only query on DBSys, and the procedure takes a single argument, the company
            ' code, with no key.
            Dim CMD_Dati As New Odbc.OdbcCommand("{call AnagraficaAzienda (?)}", DBSys)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", CodiceAzienda)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New Anagrafiche.AnagraficaAziendaDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Three arguments in order: company, configuration key and language code. Lingua is bound as
    ''' given, with no trim.
    ''' </summary>
    Public Function CreateDataTable_ConfigSollecito(ByVal Chiave As Integer, ByVal Lingua As String) As DataTable
        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call ConfigSollecito (?,?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CHIAVE", Chiave)
            CMD_Dati.Parameters.AddWithValue("@_LINGUA", Lingua)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New Scadenze.ConfigSollecitoDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Due dates for one holder, keyed by the holder's code as a String rather than a numeric
    ''' document key.
    ''' </summary>
    Public Function CreateDataTable_Scadenze(ByVal Intestatario As String) As DataTable
        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call Scadenze (?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_INTESTATARIO", Intestatario)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New Scadenze.ScadenzeDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same argument layout as CreateDataTable_ConfigSollecito, company, key and language, but a
    ''' different procedure and a typed table in the PagamentiScadenze dataset.
    ''' </summary>
    Public Function CreateDataTable_ConfigAvvisoPag(ByVal Chiave As Integer, ByVal Lingua As String) As DataTable
        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call ConfigAvvisoPag (?,?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CHIAVE", Chiave)
            CMD_Dati.Parameters.AddWithValue("@_LINGUA", Lingua)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New PagamentiScadenze.ConfigAvvisoPagDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Six arguments, in this order: company, holder, payment date from, payment date to,
    ''' accounting reason code and payment type. The two dates are Integers and are sent without
    ''' conversion.
    ''' </summary>
    Public Function CreateDataTable_PagamentiScadenze(ByVal Intestatario As String, ByVal DataPagDa As Integer, ByVal DataPagA As Integer, ByVal CodCausCont As String, ByVal TipoPag As String) As DataTable
        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call PagamentiScadenze (?,?,?,?,?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_INTESTATARIO", Intestatario)
            CMD_Dati.Parameters.AddWithValue("@_DATAPAGDA", DataPagDa)
            CMD_Dati.Parameters.AddWithValue("@_DATAPAGA", DataPagA)
            CMD_Dati.Parameters.AddWithValue("@_CODCAUSCONT", CodCausCont)
            CMD_Dati.Parameters.AddWithValue("@_TIPOPAG", TipoPag)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            ' The generated table type name starts with a lower-case letter and is used as it
            ' stands.
            Dim dt As New PagamentiScadenze.pagamentiScadenzeDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The job order is identified by a String code, bound second after the company code.
    ''' </summary>
    Public Function CreateDataTable_Commessa(ByVal CodiceCommessa As String) As DataTable
        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call Commessa (?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CODICE", CodiceCommessa)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New Commessa.CommessaDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function CreateDataTable_NoteCommessa(ByVal CodiceCommessa As String) As DataTable
        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call NoteCommessa (?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CODICECOMMESSA", CodiceCommessa)
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New Commessa.NoteDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The Completa flag is converted by Utility.Convert_BooleanToInt before binding, as the third
    ''' argument. The rows go into the Commessa table, the same type CreateDataTable_Commessa fills.
    ''' </summary>
    Public Function CreateDataTable_DistintaCommessa(ByVal CodiceCommessa As String, ByVal Completa As Boolean) As DataTable
        Try

            Dim CMD_Dati As New Odbc.OdbcCommand("{call DistintaCommessa (?,?,?)}", DBData)
            CMD_Dati.CommandType = CommandType.StoredProcedure
            CMD_Dati.Parameters.AddWithValue("@_DITTA", Login.Azienda)
            CMD_Dati.Parameters.AddWithValue("@_CODICE", CodiceCommessa)
            ' The integer produced by the helper is what the procedure receives; the Boolean
            ' itself is never bound.
            CMD_Dati.Parameters.AddWithValue("@_COMPLETA", Utility.Convert_BooleanToInt(Completa))
            Dim DA_Dati As New OdbcDataAdapter(CMD_Dati)
            Dim dt As New Commessa.CommessaDataTable
            DA_Dati.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
