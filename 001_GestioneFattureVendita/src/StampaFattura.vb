' Builds sales invoice PDFs with the Siberix report library, either for one invoice by key or for
' every invoice in a date and number range, and picks a per-company layout from the Azienda value.
' The two public entry points open the company data connection and the system connection from
' Login, hand off to a company-specific method, and close both connections however that method
' ends. Each company method reads the invoice header through FunzioniFattureVendita, in some
' layouts also the customer record through FunzioniElementi, and passes them to a layout method
' that adds pages to a Report. It then publishes the report to a path built by Utility.CreatePath
' and returns that path after Utility.CryptData. Every printing method catches its exceptions,
' logs them with the current user and returns an empty string, which is the only failure signal
' callers get; the block prints run one shared query over dt_fatven_head and add all selected
' invoices to a single report.
Imports PWKernel
Imports TelnoVan
Imports System.Data.Odbc
Imports System.Net.HttpWebRequest
Imports System.Web.HttpContext
Imports System.Math
Imports System.Web
Imports System.Xml.XmlTextReader
Imports Siberix.Report.Report
Imports Siberix.Report.Data
Imports Siberix.Report.Rappresentation
Imports Siberix.Report.Configuration
Imports Siberix.Report
Imports Siberix.Report.Viewer.Viewer
Partial Public Class StampaFattura

	''' <summary>
	''' Login supplies DBAziendaString and DBString for the two connections, Utente for every log
	''' entry, and is handed to each helper object built in this class.
	''' </summary>
	Private Login As TelnoVan.TelnoVan.StrutturaLogin
	''' <summary>
	''' Utility builds output paths, transforms the returned path with CryptData, writes the error
	''' log and loads language dictionaries.
	''' </summary>
	Private Utility As TelnoVan.TelnoVan
	''' <summary>
	''' Language is the dictionary given at construction. The DorvaVia block print swaps it per
	''' invoice and puts it back before returning.
	''' </summary>
	Private Language As Generic.Dictionary(Of String, String)
	''' <summary>
	''' Built once in the constructor and reused for every invoice header read by this instance.
	''' </summary>
	Private FunzioniFattureVendita As PWKernel.FunzioniFattureVendita
	''' <summary>
	''' The field instance used by the DorvaVia, Pelsavia and PelsaviaSpagna customer reads; the
	''' EvneLin, Dallevan and Tam block prints build their own local instance instead.
	''' </summary>
	Private FunzioniElementi As PWKernel.FunzioniElementi

	''' <summary>
	''' No connection is opened here. Connections live only for one call to GeneraStampa or
	''' GeneraStampaBloccoFatture, while the helpers built here are shared by all calls on this
	''' instance.
	''' </summary>
	Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal LanguageValue As Generic.Dictionary(Of String, String))
		Login = LoginValue
		Utility = New TelnoVan.TelnoVan(Login)
		Language = LanguageValue
		FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Login)
		FunzioniElementi = New PWKernel.FunzioniElementi(Login)
	End Sub

	Public Function GeneraStampa(ByVal ChiaveFattura As Integer, ByVal Azienda As Azienda, ByVal StampaImballi As Boolean) As String
		' Both connections are created before the Try so the Finally can test their State even
		' when an Open throws.
		Dim DBData As New OdbcConnection
		Dim DBSys As New OdbcConnection

		Try
			' DBData points to the company database and reaches every layout method.
			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()
			' DBSys is opened for every layout, though in this method only DorvaVia passes it on.
			' If it cannot be opened, printing fails for all layouts.
			DBSys.ConnectionString = Login.DBString
			DBSys.Open()

			Dim TestoPDF As String = ""

			' There is no Case Else and no Tam branch. For those values TestoPDF stays "" and the
			' caller gets the same empty string as on a failure.
			Select Case Azienda

                Case Azienda.DorvaVia
                    '#################################################################################################
                    '  DESCRIZIONE: FUNZIONE PER LA GENERAZIONE DEL FILEPDF DELLA FATTURA VENDITA
                    '  VALORI IN INGRESSO:   DBData: connesione al databse
                    '                        ChiaveFattura: chiave della testata delle fattura vendita
                    '  VALORE DI RITORNO:    URL PDF
                    '#################################################################################################

                    TestoPDF = DorvaVia_GeneraStampa(DBData, DBSys, ChiaveFattura)

				Case Azienda.EvneLin

                    '#################################################################################################
                    '  DESCRIZIONE: FUNZIONE PER LA GENERAZIONE DEL FILEPDF DELLA FATTURA VENDITA
                    '  VALORI IN INGRESSO:   DBData: connesione al database
                    '                        ChiaveFattura: chiave della testata delle fattura vendita
                    '  VALORE DI RITORNO:    URL PDF
                    '#################################################################################################


                    TestoPDF = EvneLin_GeneraStampa(DBData, ChiaveFattura)

                Case Azienda.Pelsavia
                    '#################################################################################################
                    '  DESCRIZIONE: FUNZIONE PER LA GENERAZIONE DEL FILEPDF DELLA FATTURA VENDITA
                    '  VALORI IN INGRESSO:   DBData: connesione al databse
                    '                        ChiaveFattura: chiave della testata delle fattura vendita
                    '  VALORE DI RITORNO:    URL PDF
                    '#################################################################################################

                    TestoPDF = Pelsavia_GeneraStampa(DBData, ChiaveFattura)

                Case Azienda.Dallevan
                    '#################################################################################################
                    '  DESCRIZIONE: FUNZIONE PER LA GENERAZIONE DEL FILEPDF DELLA FATTURA VENDITA
                    '  VALORI IN INGRESSO:   DBData: connesione al databse
                    '                        ChiaveFattura: chiave della testata delle fattura vendita
                    '  VALORE DI RITORNO:    URL PDF
                    '#################################################################################################

                    TestoPDF = Dallevan_GeneraStampa(DBData, ChiaveFattura)
                
				Case Azienda.Cyvinor
                    '#################################################################################################
                    '  DESCRIZIONE: FUNZIONE PER LA GENERAZIONE DEL FILEPDF DELLA FATTURA VENDITA
                    '  VALORI IN INGRESSO:   DBData: connesione al database
                    '                        ChiaveFattura: chiave della testata delle fattura vendita
                    '  VALORE DI RITORNO:    URL PDF
                    '#################################################################################################

                    TestoPDF = Cyvinor_GeneraStampa(DBData, ChiaveFattura)

                Case Azienda.PelsaviaSpagna
                    '#################################################################################################
                    '  DESCRIZIONE: FUNZIONE PER LA GENERAZIONE DEL FILEPDF DELLA FATTURA VENDITA
                    '  VALORI IN INGRESSO:   DBData: connesione al database
                    '                        ChiaveFattura: chiave della testata delle fattura vendita
                    '  VALORE DI RITORNO:    URL PDF
                    '#################################################################################################

                    TestoPDF = PelsaviaSpagna_GeneraStampa(DBData, ChiaveFattura)

            End Select

			' These closes plus the ones in Finally never conflict, because Finally closes only a
			' connection whose State is not Closed.
			DBData.Close()
			DBSys.Close()

			' Each company method catches its own exceptions and returns "", so an empty result
			' here usually comes from them. The Catch below mostly sees failures in opening the
			' connections.
			Return TestoPDF

		Catch ex As Exception
			' Any failure is logged under Login.Utente and turned into an empty string rather than
			' rethrown.
			Utility.LogRecord(ex, Login.Utente)

			Return ""
		Finally
			' Finally also runs after the Return statements above, so both connections are
			' released on every path, including an Open that threw halfway.
			If DBData.State <> ConnectionState.Closed Then
				DBData.Close()
			End If
			If DBSys.State <> ConnectionState.Closed Then
				DBSys.Close()
			End If
		End Try

	End Function

    ''' <summary>
    ''' Prints every invoice whose DATAFATTURA falls between DataInizio and DataFine, both bounds
    ''' included, into a single PDF. An empty NumeroInizio or NumeroFine leaves that side of the
    ''' number range open. IndirizzoDictionary is only passed to the DorvaVia, Pelsavia and Tam
    ''' layouts.
    ''' </summary>
    Public Function GeneraStampaBloccoFatture(ByVal DataInizio As Integer, ByVal DataFine As Integer,
                                        ByVal NumeroInizio As String, ByVal NumeroFine As String,
                                        ByVal Azienda As Azienda, ByVal IndirizzoDictionary As String) As String

        ' Same connection handling as GeneraStampa: created outside the Try so the Finally can
        ' inspect them.
        Dim DBData As New OdbcConnection()
        Dim DBSys As New OdbcConnection()

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBSys.ConnectionString = Login.DBString
            ' In this method DBSys is passed on only to the DorvaVia and Tam block prints, yet it
            ' is opened for every layout, so a failure here stops all of them.
            DBSys.Open()
            Dim TestoPDF As String = ""

            ' Tam appears only here, not in GeneraStampa. An Azienda value with no branch returns
            ' "".
            Select Case Azienda
                Case Azienda.DorvaVia
                    TestoPDF = DorvaVia_GeneraStampainBloccoFatture(DBData, DBSys, DataInizio, DataFine, NumeroInizio, NumeroFine, IndirizzoDictionary)
                Case Azienda.EvneLin
                    TestoPDF = EvneLin_GeneraStampainBloccoFatture(DBData, DataInizio, DataFine, NumeroInizio, NumeroFine)
                Case Azienda.Pelsavia
                    TestoPDF = Pelsavia_GeneraStampainBloccoFatture(DBData, DataInizio, DataFine, NumeroInizio, NumeroFine, IndirizzoDictionary)
                Case Azienda.Dallevan
                    TestoPDF = Dallevan_GeneraStampainBloccoFatture(DBData, DataInizio, DataFine, NumeroInizio, NumeroFine)
                Case Azienda.Tam
                    TestoPDF = Tam_GeneraStampainBloccoFatture(DBData, DBSys, DataInizio, DataFine, NumeroInizio, NumeroFine, IndirizzoDictionary)
                Case Azienda.Cyvinor
                    TestoPDF = Cyvinor_GeneraStampainBloccoFatture(DBData, DataInizio, DataFine, NumeroInizio, NumeroFine)
                Case Azienda.PelsaviaSpagna
                    TestoPDF = PelsaviaSpagna_GeneraStampainBloccoFatture(DBData, DataInizio, DataFine, NumeroInizio, NumeroFine)
            End Select

            DBData.Close()
            DBSys.Close()


            Return TestoPDF

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return ""

        Finally

            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
            If DBSys.State <> ConnectionState.Closed Then
                DBSys.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Reads the header, names the file after the invoice, lets the EvneLin layout fill a new
    ''' report, publishes it and returns the transformed path.
    ''' </summary>
    Public Function EvneLin_GeneraStampa(ByRef DBData As OdbcConnection, ByVal ChiaveFattura As Integer) As String
        Try

            Dim Fattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, ChiaveFattura)
            ' The name depends only on NumeroFattura and DataFattura, so printing the same invoice
            ' twice targets the same path.
            Dim NomeFile As String = "FatturaVendita_" & Fattura.NumeroFattura & "_" & Fattura.DataFattura & ".pdf"
            ' NomeFile is appended directly to whatever CreatePath returns; no separator is added
            ' here.
            Dim url As String = Utility.CreatePath(0, "GENERIC", "", "", 0, "") & NomeFile
            Dim myReport As New Siberix.Report.Report()

            ' The layout must run before Publish, because Publish writes the report exactly as
            ' filled so far.
            EvneLin_GeneraDocumentoPDF(DBData, myReport, Fattura)

            myReport.Publish(url, FileFormat.Pdf)

            ' The caller receives the path after Utility.CryptData, not the plain path passed to
            ' Publish.
            Return Utility.CryptData(url)

        Catch ex As Exception

            ' A failure in the header read, layout or Publish logs the error and returns "", so
            ' the caller never gets a path for a report that was not published.
            Utility.LogRecord(ex, Login.Utente)
            Return ""

        End Try
    End Function

    ''' <summary>
    ''' Block print for EvneLin: selects matching header keys and appends each invoice to one shared
    ''' report, published once at the end.
    ''' </summary>
    Public Function EvneLin_GeneraStampainBloccoFatture(ByRef DBData As OdbcConnection, ByVal DataInizio As Integer, ByVal DataFine As Integer,
                                        ByVal NumeroInizio As String, ByVal NumeroFine As String) As String

        Try

            ' The name carries the current day and a unique suffix, so each block print gets its
            ' own file.
            Dim NomeFile As String = "FattureVendita_" & DateTime.Now.ToString("yyyyMMdd") & "_" & Guid.NewGuid().ToString("N") & ".pdf"
            Dim url As String = Utility.CreatePath(0, "GENERIC", "", "", 0, "") & NomeFile
            Dim myReport As New Siberix.Report.Report()


            'Recupera la lista delle chiavi delle fatture da stampare
            Dim query As String
            ' The date bounds are Integers concatenated as numbers, and both are inclusive.
            ' DataInizio equal to DataFine selects one DATAFATTURA value; DataInizio greater than
            ' DataFine selects no rows.
            query = "SELECT CHIAVE FROM dt_fatven_head " & " WHERE DATAFATTURA >= " & DataInizio & " AND DATAFATTURA <= " & DataFine

            ' ODBC matches "?" markers by position, not by the names given to AddWithValue. The
            ' parameter blocks below must use the same conditions and order as these appends.
            ' Example: NumeroInizio "" and NumeroFine "50" add only "<= ?" and only @NumeroFine,
            ' which fills that single marker.
            If NumeroInizio <> "" Then
                query += " AND NUMEROFATTURA >= ? "
            End If
            If NumeroFine <> "" Then
                query += " AND NUMEROFATTURA <= ?"
            End If

            Dim DataAdapter As OdbcDataAdapter = New OdbcDataAdapter(query, DBData)
            If NumeroInizio <> "" Then
                ' NumeroInizio is bound as the string itself, while NumeroFine is bound as the
                ' number Val returns. Val reads leading digits: "50" gives 50, "50B" gives 50 and
                ' "B50" gives 0.
                DataAdapter.SelectCommand.Parameters.AddWithValue("@NumeroInizio", NumeroInizio)
            End If
            If NumeroFine <> "" Then
                DataAdapter.SelectCommand.Parameters.AddWithValue("@NumeroFine", Val(NumeroFine))
            End If
            Dim oDataTable As DataTable = New DataTable
            ' The query has no ORDER BY, so the order of invoices inside the PDF is whatever order
            ' the database returns the rows.
            DataAdapter.Fill(oDataTable)

            Dim TestaFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita
            Dim Enumeratore = oDataTable.Rows.GetEnumerator
            Dim Elemento As PWKernel.FunzioniElementi = New PWKernel.FunzioniElementi(Login)

            'Elenca le chiavi delle fatture 
            While Enumeratore.MoveNext
                ' Each key causes a separate header read on the same open connection.
                TestaFattura = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, Enumeratore.Current("CHIAVE"))

                ' Every invoice goes into the same myReport, so one file holds the whole range.
                EvneLin_GeneraDocumentoPDF(DBData, myReport, TestaFattura)
            End While

            ' Publish runs even when no row matched, and in that case this method has added
            ' nothing to the report.
            myReport.Publish(url, FileFormat.Pdf)

            Return Utility.CryptData(url)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return ""

        End Try

    End Function


    ''' <summary>
    ''' Same steps as EvneLin_GeneraStampa, but the layout also receives DBsys.
    ''' </summary>
    Public Function DorvaVia_GeneraStampa(ByRef DBData As OdbcConnection, ByRef DBsys As OdbcConnection, ByVal ChiaveFattura As Integer) As String

        Try

            Dim Fattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, ChiaveFattura)
            Dim NomeFile As String = "FatturaVendita_" & Fattura.NumeroFattura & "_" & Fattura.DataFattura & ".pdf"
            Dim url As String = Utility.CreatePath(0, "GENERIC", "", "", 0, "") & NomeFile
            Dim myReport As New Siberix.Report.Report()

            DorvaVia_GeneraDocumentoPDF(DBData, DBsys, myReport, Fattura)

            myReport.Publish(url, FileFormat.Pdf)

            Return Utility.CryptData(url)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Same query and loop as the EvneLin block print. In addition, for each invoice the customer
    ''' record is read first so that Language can be chosen.
    ''' </summary>
    Public Function DorvaVia_GeneraStampainBloccoFatture(ByRef DBData As OdbcConnection, ByRef DBsys As OdbcConnection, ByVal DataInizio As Integer, ByVal DataFine As Integer,
                                        ByVal NumeroInizio As String, ByVal NumeroFine As String, ByVal IndirizzoDictionary As String) As String

        ' The original dictionary is saved before the Try so the Finally can restore it even if an
        ' invoice fails partway through the loop.
        Dim LanguageOriginale As Generic.Dictionary(Of String, String) = Language

        Try

            Dim NomeFile As String = "FattureVendita_" & DateTime.Now.ToString("yyyyMMdd") & "_" & Guid.NewGuid().ToString("N") & ".pdf"
            Dim url As String = Utility.CreatePath(0, "GENERIC", "", "", 0, "") & NomeFile
            Dim myReport As New Siberix.Report.Report()

            'Recupera la lista delle chiavi delle fatture da stampare
            Dim query As String
            query = "SELECT CHIAVE FROM dt_fatven_head " & " WHERE DATAFATTURA >= " & DataInizio & " AND DATAFATTURA <= " & DataFine

            If NumeroInizio <> "" Then
                query += " AND NUMEROFATTURA >= ? "
            End If
            If NumeroFine <> "" Then
                query += " AND NUMEROFATTURA <= ?"
            End If
            Dim DataAdapter As OdbcDataAdapter = New OdbcDataAdapter(query, DBData)
            If NumeroInizio <> "" Then
                DataAdapter.SelectCommand.Parameters.AddWithValue("@NumeroInizio", NumeroInizio)
            End If
            If NumeroFine <> "" Then
                DataAdapter.SelectCommand.Parameters.AddWithValue("@NumeroFine", Val(NumeroFine))
            End If
            Dim oDataTable As DataTable = New DataTable
            DataAdapter.Fill(oDataTable)

            'Elenca le chiavi delle fatture 
            Dim Enumeratore = oDataTable.Rows.GetEnumerator
            While Enumeratore.MoveNext
                Dim Fattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, Enumeratore.Current("CHIAVE"))

                ' This overload is called without the connection and in Nessuno mode, and only
                ' Nazione is read from the result.
                Dim ElementoStruttura As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(Fattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoIndirizzi.Nessuno, False, False, False, False, False)

                ' Nazione 0 and 82 keep the caller's dictionary. Any other value loads the "en"
                ' dictionary through IndirizzoDictionary, and it is reloaded for each such invoice
                ' rather than cached.
                If Not ElementoStruttura.Nazione = 0 AndAlso Not ElementoStruttura.Nazione = 82 Then
                    Language = Utility.GetDictionary("en", IndirizzoDictionary, "application")
                Else
                    ' The reset is needed because Language is a field. Without it, an invoice that
                    ' follows one with another Nazione would keep the English dictionary.
                    Language = LanguageOriginale
                End If


                ' The layout is called only after Language has been set for this invoice.
                DorvaVia_GeneraDocumentoPDF(DBData, DBsys, myReport, Fattura)

            End While

            myReport.Publish(url, FileFormat.Pdf)

            Return Utility.CryptData(url)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return ""

        Finally

            ' Restored on success and on failure, so later calls on this object use the caller's
            ' dictionary again.
            Language = LanguageOriginale

        End Try

    End Function

    Public Function Pelsavia_GeneraStampa(ByRef DBData As OdbcConnection, ByVal ChiaveFattura As Integer) As String
        Try

            Dim Fattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, ChiaveFattura)

            ' The customer is read in Tutti mode before the file name and report exist, so a
            ' missing customer stops the print before anything is built.
            Dim Elemento As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, Fattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoIndirizzi.Tutti, False, True, False, False, False)

            ' A Codice that is blank after Trim counts as not found. The exception is caught
            ' below, logged, and the method returns "".
            If Trim(Elemento.Codice) = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi")
            End If

            Dim NomeFile As String = "FatturaVendita_" & Fattura.NumeroFattura & "_" & Fattura.DataFattura & ".pdf"
            Dim url As String = Utility.CreatePath(0, "GENERIC", "", "", 0, "") & NomeFile
            Dim myReport As New Siberix.Report.Report()


            ' Unlike the EvneLin and Dallevan layouts, this one also receives the customer record.
            Pelsavia_GeneraDocumentoPDF(DBData, myReport, Fattura, Elemento)

            myReport.Publish(url, FileFormat.Pdf)

            Return Utility.CryptData(url)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return ""

        End Try
    End Function

    ''' <summary>
    ''' Block print for Pelsavia; IndirizzoDictionary is accepted but not used in this body.
    ''' </summary>
    Public Function Pelsavia_GeneraStampainBloccoFatture(ByRef DBData As OdbcConnection, ByVal DataInizio As Integer, ByVal DataFine As Integer,
                                        ByVal NumeroInizio As String, ByVal NumeroFine As String, ByVal IndirizzoDictionary As String) As String

        Try

            Dim NomeFile As String = "FattureVendita_" & DateTime.Now.ToString("yyyyMMdd") & "_" & Guid.NewGuid().ToString("N") & ".pdf"
            Dim url As String = Utility.CreatePath(0, "GENERIC", "", "", 0, "") & NomeFile
            Dim myReport As New Siberix.Report.Report()

            'Recupera la lista delle chiavi delle fatture da stampare
            Dim query As String
            query = "SELECT CHIAVE FROM dt_fatven_head " & " WHERE DATAFATTURA >= " & DataInizio & " AND DATAFATTURA <= " & DataFine

            If NumeroInizio <> "" Then
                query += " AND NUMEROFATTURA >= ? "
            End If
            If NumeroFine <> "" Then
                query += " AND NUMEROFATTURA <= ?"
            End If

            Dim DataAdapter As OdbcDataAdapter = New OdbcDataAdapter(query, DBData)
            If NumeroInizio <> "" Then
                DataAdapter.SelectCommand.Parameters.AddWithValue("@NumeroInizio", NumeroInizio)
            End If
            If NumeroFine <> "" Then
                DataAdapter.SelectCommand.Parameters.AddWithValue("@NumeroFine", Val(NumeroFine))
            End If
            Dim oDataTable As DataTable = New DataTable
            DataAdapter.Fill(oDataTable)

            'Elenca le chiavi delle fatture 
            Dim Enumeratore = oDataTable.Rows.GetEnumerator

            ' Declared outside the loop and overwritten on each pass.
            Dim Fattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita
            Dim Elemento As PWKernel.FunzioniElementi.AnagraficaElementi
            While Enumeratore.MoveNext
                Fattura = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, Enumeratore.Current("CHIAVE"))
                ' The block print reads the customer in Spedizione mode, not the Tutti mode of the
                ' single print, and does not test Codice, so whatever record comes back reaches
                ' the layout.
                Elemento = FunzioniElementi.PrelevaAnagraficaElementi(DBData, Fattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoIndirizzi.Spedizione, False, True, False, False, False)
                Pelsavia_GeneraDocumentoPDF(DBData, myReport, Fattura, Elemento)
            End While


            ' One Publish for the whole range, after the loop has appended every invoice.
            myReport.Publish(url, FileFormat.Pdf)

            Return Utility.CryptData(url)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Same steps as the EvneLin single print, using the Dallevan layout, with no customer read.
    ''' </summary>
    Public Function Dallevan_GeneraStampa(ByRef DBData As OdbcConnection, ByVal ChiaveFattura As Integer) As String
        Try

            Dim Fattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, ChiaveFattura)

            Dim NomeFile As String = "FatturaVendita_" & Fattura.NumeroFattura & "_" & Fattura.DataFattura & ".pdf"
            Dim url As String = Utility.CreatePath(0, "GENERIC", "", "", 0, "") & NomeFile
            Dim myReport As New Siberix.Report.Report()


            ' The layout gets only the connection, the report and the header.
            Dallevan_GeneraDocumentoPDF(DBData, myReport, Fattura)

            myReport.Publish(url, FileFormat.Pdf)

            Return Utility.CryptData(url)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return ""

        End Try
    End Function

    ''' <summary>
    ''' Same query and loop as the EvneLin block print, using the Dallevan layout.
    ''' </summary>
    Public Function Dallevan_GeneraStampainBloccoFatture(ByRef DBData As OdbcConnection, ByVal DataInizio As Integer, ByVal DataFine As Integer,
                                        ByVal NumeroInizio As String, ByVal NumeroFine As String) As String

        Try

            Dim NomeFile As String = "FattureVendita_" & DateTime.Now.ToString("yyyyMMdd") & "_" & Guid.NewGuid().ToString("N") & ".pdf"
            Dim url As String = Utility.CreatePath(0, "GENERIC", "", "", 0, "") & NomeFile
            Dim myReport As New Siberix.Report.Report()


            'Recupera la lista delle chiavi delle fatture da stampare
            Dim query As String
            query = "SELECT CHIAVE FROM dt_fatven_head " & " WHERE DATAFATTURA >= " & DataInizio & " AND DATAFATTURA <= " & DataFine

            If NumeroInizio <> "" Then
                query += " AND NUMEROFATTURA >= ? "
            End If
            If NumeroFine <> "" Then
                query += " AND NUMEROFATTURA <= ?"
            End If

            Dim DataAdapter As OdbcDataAdapter = New OdbcDataAdapter(query, DBData)
            If NumeroInizio <> "" Then
                DataAdapter.SelectCommand.Parameters.AddWithValue("@NumeroInizio", NumeroInizio)
            End If
            If NumeroFine <> "" Then
                DataAdapter.SelectCommand.Parameters.AddWithValue("@NumeroFine", Val(NumeroFine))
            End If
            Dim oDataTable As DataTable = New DataTable
            DataAdapter.Fill(oDataTable)

            Dim TestaFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita
            Dim Enumeratore = oDataTable.Rows.GetEnumerator
            Dim Elemento As PWKernel.FunzioniElementi = New PWKernel.FunzioniElementi(Login)

            'Elenca le chiavi delle fatture 
            While Enumeratore.MoveNext
                ' Each key is turned into a full header before being passed to the Dallevan
                ' layout.
                TestaFattura = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, Enumeratore.Current("CHIAVE"))

                Dallevan_GeneraDocumentoPDF(DBData, myReport, TestaFattura)
            End While

            myReport.Publish(url, FileFormat.Pdf)

            Return Utility.CryptData(url)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return ""

        End Try

    End Function

	''' <summary>
	''' Tam exists only as a block print. For each invoice it reads the customer and hands both
	''' connections, the header and the customer to a TAM_FatturaVendita object.
	''' </summary>
	Public Function Tam_GeneraStampainBloccoFatture(ByRef DbData As OdbcConnection, ByRef DbSys As OdbcConnection, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal NumeroInizio As String, ByVal NumeroFine As String, ByVal IndirizzoDictionary As String) As String

		Try

			Dim NomeFile As String = "FattureVendita_" & DateTime.Now.ToString("yyyyMMdd") & "_" & Guid.NewGuid().ToString("N") & ".pdf"
			Dim Url As String = Utility.CreatePath(0, "GENERIC", "", "", 0, "") & NomeFile
			Dim MyReport As New Siberix.Report.Report()


			'Recupera la lista delle chiavi delle fatture da stampare
			Dim Query As String
			Query = "SELECT CHIAVE FROM dt_fatven_head " & " WHERE DATAFATTURA >= " & DataInizio & " AND DATAFATTURA <= " & DataFine

			If NumeroInizio <> "" Then
				Query += " AND NUMEROFATTURA >= ? "
			End If
			If NumeroFine <> "" Then
				Query += " AND NUMEROFATTURA <= ?"
			End If

			Dim DataAdapter As OdbcDataAdapter = New OdbcDataAdapter(Query, DbData)
			If NumeroInizio <> "" Then
				DataAdapter.SelectCommand.Parameters.AddWithValue("@NumeroInizio", NumeroInizio)
			End If
			If NumeroFine <> "" Then
				DataAdapter.SelectCommand.Parameters.AddWithValue("@NumeroFine", Val(NumeroFine))
			End If
			Dim oDataTable As DataTable = New DataTable
			DataAdapter.Fill(oDataTable)

			Dim TestaFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita
			Dim Enumeratore = oDataTable.Rows.GetEnumerator
			' A local FunzioniElementi built from the same Login, separate from the field
			' instance.
			Dim Elemento As PWKernel.FunzioniElementi = New PWKernel.FunzioniElementi(Login)

			'Elenca le chiavi delle fatture 
			While Enumeratore.MoveNext
				TestaFattura = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DbData, Enumeratore.Current("CHIAVE"))
				' Nessuno mode, as in the DorvaVia block print. The result is passed on whole
				' rather than tested here.
				Dim Entita As PWKernel.FunzioniElementi.AnagraficaElementi = Elemento.PrelevaAnagraficaElementi(DbData, TestaFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoIndirizzi.Nessuno, False, False, False, False, False)
				' A new TAM_FatturaVendita per invoice, built with Login and IndirizzoDictionary,
				' so no instance is reused between invoices.
				Dim FatturaVendita As New TAM_FatturaVendita(Login, IndirizzoDictionary)
				' Both connections reach the Tam layout, which appends to the shared MyReport.
				FatturaVendita.PDF(DbData, DbSys, MyReport, TestaFattura, Entita)

			End While

			' Published once after the loop, so a failure on any invoice returns "" and no file
			' path is returned for the partial report.
			MyReport.Publish(Url, FileFormat.Pdf)

			Return Utility.CryptData(Url)

		Catch ex As Exception

			Utility.LogRecord(ex, Login.Utente)
			Return ""

		End Try

	End Function

    ''' <summary>
    ''' Same steps as the EvneLin single print, using the Cyvinor layout, with no customer read.
    ''' </summary>
    Public Function Cyvinor_GeneraStampa(ByRef DBData As OdbcConnection, ByVal ChiaveFattura As Integer) As String
        Try

            Dim Fattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, ChiaveFattura)
            Dim NomeFile As String = "FatturaVendita_" & Fattura.NumeroFattura & "_" & Fattura.DataFattura & ".pdf"
            Dim url As String = Utility.CreatePath(0, "GENERIC", "", "", 0, "") & NomeFile
            Dim myReport As New Siberix.Report.Report()

            ' Layout before Publish, for the same reason as in the other single prints.
            Cyvinor_GeneraDocumentoPDF(DBData, myReport, Fattura)

            myReport.Publish(url, FileFormat.Pdf)

            Return Utility.CryptData(url)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return ""

        End Try
    End Function

    ''' <summary>
    ''' Same query and loop as the other block prints. Each invoice goes through
    ''' Cyvinor_GeneraDocumentoPDF into one shared report.
    ''' </summary>
    Public Function Cyvinor_GeneraStampainBloccoFatture(ByRef DBData As OdbcConnection, ByVal DataInizio As Integer, ByVal DataFine As Integer,
                                        ByVal NumeroInizio As String, ByVal NumeroFine As String) As String

        Try

            Dim NomeFile As String = "FattureVendita_" & DateTime.Now.ToString("yyyyMMdd") & "_" & Guid.NewGuid().ToString("N") & ".pdf"
            Dim url As String = Utility.CreatePath(0, "GENERIC", "", "", 0, "") & NomeFile
            Dim myReport As New Siberix.Report.Report()


            'Recupera la lista delle chiavi delle fatture da stampare
            Dim query As String
            query = "SELECT CHIAVE FROM dt_fatven_head " & " WHERE DATAFATTURA >= " & DataInizio & " AND DATAFATTURA <= " & DataFine

            If NumeroInizio <> "" Then
                query += " AND NUMEROFATTURA >= ? "
            End If
            If NumeroFine <> "" Then
                query += " AND NUMEROFATTURA <= ?"
            End If

            Dim DataAdapter As OdbcDataAdapter = New OdbcDataAdapter(query, DBData)
            If NumeroInizio <> "" Then
                DataAdapter.SelectCommand.Parameters.AddWithValue("@NumeroInizio", NumeroInizio)
            End If
            If NumeroFine <> "" Then
                DataAdapter.SelectCommand.Parameters.AddWithValue("@NumeroFine", Val(NumeroFine))
            End If
            Dim oDataTable As DataTable = New DataTable
            DataAdapter.Fill(oDataTable)

            Dim TestaFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita
            Dim Enumeratore = oDataTable.Rows.GetEnumerator

            'Elenca le chiavi delle fatture 
            While Enumeratore.MoveNext
                TestaFattura = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, Enumeratore.Current("CHIAVE"))

                ' Each invoice is appended to the shared report; no customer record is read for
                ' this layout.
                Cyvinor_GeneraDocumentoPDF(DBData, myReport, TestaFattura)
            End While

            ' Publish once for the whole range, even when the query matched no rows.
            myReport.Publish(url, FileFormat.Pdf)

            Return Utility.CryptData(url)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Reads the customer record with ModalitaRecuperoIndirizzi.Spedizione before laying out the
    ''' invoice. This is the same mode the Pelsavia block print uses.
    ''' </summary>
    Public Function PelsaviaSpagna_GeneraStampa(ByRef DBData As OdbcConnection, ByVal ChiaveFattura As Integer) As String
        Try

            Dim Fattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, ChiaveFattura)
            Dim NomeFile As String = "FatturaVendita_" & Fattura.NumeroFattura & "_" & Fattura.DataFattura & ".pdf"
            ' The customer is read before the report is created, and unlike Pelsavia_GeneraStampa
            ' the Codice is not checked, so the record goes to the layout as returned.
            Dim Elemento As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, Fattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoIndirizzi.Spedizione, False, True, True, False, False)
            Dim url As String = Utility.CreatePath(0, "GENERIC", "", "", 0, "") & NomeFile
            Dim myReport As New Siberix.Report.Report()


            ' The layout receives the header and the customer record together.
            PelsaviaSpagna_GeneraDocumentoPDF(DBData, myReport, Fattura, Elemento)

            myReport.Publish(url, FileFormat.Pdf)

            Return Utility.CryptData(url)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return ""

        End Try
    End Function

    End Class
