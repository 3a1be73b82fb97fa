Imports System.Data.Odbc
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web

Partial Public Class TelnoVan

#Region "Dizionari"
	''' <summary>Folder path with the callers' "\" separators turned into the separator of this system.</summary>
	Private Shared Function PercorsoLocale(ByVal Percorso As String) As String
		Return (Percorso & "").Replace("\"c, Path.DirectorySeparatorChar).Replace("/"c, Path.DirectorySeparatorChar)
	End Function

	''' <summary>
	''' Reads the dictionary file Percorso\Nome.lingua (e.g. Dictionary\application.it): an XML file whose root holds one
	''' element per key, &lt;item key="k"&gt;value&lt;/item&gt; or &lt;k&gt;value&lt;/k&gt; (a value attribute wins over the text).
	''' Empty when the file is missing (callers fall back to the key), Nothing when it is unreadable.
	''' </summary>
	Public Function GetDictionary(ByVal Lingua As String, ByVal Percorso As String, Optional ByVal Nome As String = "application") As Dictionary(Of String, String)
		Dim File_ As String = Path.Combine(PercorsoLocale(Percorso), Nome & "." & (Lingua & "").Trim.ToLower)
		If Not File.Exists(File_) Then Return New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
		Return GetDictionary(File_)
	End Function

	Public Function GetDictionary(ByVal Lingua As String, ByVal Percorso As String, ByVal Tipo As TypeDictionary) As Dictionary(Of String, String)
		Return GetDictionary(Lingua, Percorso, Tipo.ToString.ToLower)
	End Function

	Public Function GetDictionary(ByVal FileDizionario As String) As Dictionary(Of String, String)
		Try
			Dim Diz As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
			For Each El As XElement In XDocument.Load(PercorsoLocale(FileDizionario)).Root.Elements
				Dim Chiave As String = If(El.Attribute("key"), If(El.Attribute("name"), Nothing))?.Value
				If Chiave Is Nothing Then Chiave = El.Name.LocalName
				Diz(Chiave) = If(El.Attribute("value")?.Value, El.Value)
			Next
			Return Diz
		Catch ex As Exception
			LogRecord(ex, If(Login Is Nothing, "", Login.Utente))
			Return Nothing
		End Try
	End Function

	''' <summary>First dictionary with words among Lingue, in order; LinguaTrovata receives its language.</summary>
	Public Function GetDictionaryWithFallBack(ByVal Lingue As String(), ByVal Percorso As String, ByRef LinguaTrovata As String, Optional ByVal Nome As String = "application") As Dictionary(Of String, String)
		For Each L As String In Lingue
			Dim Diz As Dictionary(Of String, String) = GetDictionary(L, Percorso, Nome)
			If Diz IsNot Nothing AndAlso Diz.Count > 0 Then
				LinguaTrovata = L
				Return Diz
			End If
		Next
		Return Nothing
	End Function

	''' <summary>Translation of Key in the dictionary file FileDizionario (a folder takes its application.lingua file); Key itself when not found.</summary>
	Public Function TranslateKey(ByVal Key As String, ByVal Lingua As String, ByVal FileDizionario As String) As String
		Dim Diz As Dictionary(Of String, String) = If(Directory.Exists(PercorsoLocale(FileDizionario)), GetDictionary(Lingua, FileDizionario), GetDictionary(FileDizionario))
		If Diz IsNot Nothing AndAlso Diz.ContainsKey(Key) Then Return Diz(Key)
		Return Key
	End Function
#End Region

#Region "Scrittura record"
	Private Shared Function Condizioni(ByVal Where As StringCollection) As String
		Dim Parti As New List(Of String)
		If Where IsNot Nothing Then
			For Each C As String In Where
				If (C & "").Trim <> "" Then Parti.Add("(" & C & ")")
			Next
		End If
		If Parti.Count = 0 Then Throw New ArgumentException("er_WhereVuota")
		Return " WHERE " & String.Join(" AND ", Parti)
	End Function

	''' <summary>
	''' Deletes the rows of Table matching every condition of Where (never the whole table) and returns their number, -1 on
	''' error. With Multipla False the delete runs only when exactly one row matches; otherwise the count is returned and
	''' nothing is deleted.
	''' </summary>
	Public Function DeleteRecord(ByRef DB As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Table As String, ByVal Where As StringCollection, Optional ByVal Multipla As Boolean = True) As Integer
		Try
			Dim Filtro As String = Condizioni(Where)
			If Not Multipla Then
				Dim Righe As Integer = CInt(New OdbcCommand("SELECT COUNT(*) FROM " & Table & Filtro, DB, DBTran).ExecuteScalar())
				If Righe <> 1 Then Return Righe
			End If
			Return New OdbcCommand("DELETE FROM " & Table & Filtro, DB, DBTran).ExecuteNonQuery()
		Catch ex As Exception
			LogRecord(ex, If(Login Is Nothing, "", Login.Utente))
			Return -1
		End Try
	End Function

	Public Function DeleteRecord(ByVal DBString As String, ByVal Table As String, ByVal Where As StringCollection, Optional ByVal Multipla As Boolean = True) As Integer
		Try
			Using DB As New OdbcConnection(DBString)
				DB.Open()
				Return DeleteRecord(DB, Nothing, Table, Where, Multipla)
			End Using
		Catch ex As Exception
			LogRecord(ex, If(Login Is Nothing, "", Login.Utente))
			Return -1
		End Try
	End Function

	''' <summary>Sets Field to Value (a parameter) in the rows of Table matching Where; returns the rows changed, -1 on error.
	''' With no Field it changes nothing and returns how many rows match.</summary>
	Public Function SetFlag(ByRef DB As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Table As String, Optional ByVal Value As Object = Nothing, Optional ByVal Field As String = "", Optional ByVal Where As StringCollection = Nothing) As Integer
		Try
			If String.IsNullOrEmpty(Field) Then Return CInt(New OdbcCommand("SELECT COUNT(*) FROM " & Table & Condizioni(Where), DB, DBTran).ExecuteScalar())
			Dim Cmd As New OdbcCommand("UPDATE " & Table & " SET " & Field & "=?" & Condizioni(Where), DB, DBTran)
			Cmd.Parameters.AddWithValue("@VALORE", If(Value, DBNull.Value))
			Return Cmd.ExecuteNonQuery()
		Catch ex As Exception
			LogRecord(ex, If(Login Is Nothing, "", Login.Utente))
			Return -1
		End Try
	End Function

	Public Function SetFlag(ByVal DBString As String, ByVal Table As String, ByVal Value As Object, ByVal Field As String, ByVal Where As StringCollection) As Integer
		Try
			Using DB As New OdbcConnection(DBString)
				DB.Open()
				Return SetFlag(DB, Nothing, Table, Value, Field, Where)
			End Using
		Catch ex As Exception
			LogRecord(ex, If(Login Is Nothing, "", Login.Utente))
			Return -1
		End Try
	End Function

	Public Function GetOdbcDataReader(ByRef DB As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal SQL As String) As OdbcDataReader
		Return New OdbcCommand(SQL, DB, DBTran).ExecuteReader()
	End Function

	Public Function GetIDataReader(ByRef DB As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal SQL As String) As IDataReader
		Return GetOdbcDataReader(DB, DBTran, SQL)
	End Function

	''' <summary>Name of a system table (pw_...) as seen from a company connection: qualified with the system database when it is another one.</summary>
	Public Function TSR(ByVal Tabella As String) As String
		Dim Sys As New OdbcConnectionStringBuilder(If(Login.DBString, ""))
		Dim Dati As New OdbcConnectionStringBuilder(If(Login.DBAziendaString, ""))
		Dim DBSys As Object = Nothing, DBDati As Object = Nothing
		Sys.TryGetValue("Database", DBSys)
		Dati.TryGetValue("Database", DBDati)
		If (DBSys & "") = "" OrElse String.Equals(DBSys & "", DBDati & "", StringComparison.OrdinalIgnoreCase) Then Return Tabella
		Return DBSys & "." & Tabella
	End Function
#End Region

#Region "Parametri e autorizzazioni"
	''' <summary>
	''' Parameter values (code → value) of an application for the logged company, group and user. They are kept with the
	''' function settings in pw_accessi_fun (GRUPPOFUNZIONI = parameter group) and resolved the same way as GetFunctions.
	''' </summary>
	Public Function GetParameters(ByVal Applicazione As String, Optional ByVal Gruppo As String = "", Optional ByVal UseUser As Boolean = True) As Dictionary(Of String, String)
		Return GetFunctions(Applicazione, Gruppo, UseUser)
	End Function

	Public Function GetParameters(ByRef DB As OdbcConnection, ByVal Applicazione As String, Optional ByVal Gruppo As String = "", Optional ByVal UseUser As Boolean = True) As Dictionary(Of String, String)
		Return GetFunctions(DB, Applicazione, Gruppo, UseUser)
	End Function

	Public Function GetParameters(ByRef DB As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Applicazione As String, Optional ByVal Gruppo As String = "", Optional ByVal UseUser As Boolean = True) As Dictionary(Of String, String)
		Return GetParameters(Applicazione, Gruppo, UseUser)
	End Function

	''' <summary>One parameter value; "" when it is not set.</summary>
	Public Function GetParameter(ByVal Codice As String, ByVal Gruppo As String, ByVal Applicazione As String, ByVal UseUser As Boolean) As String
		Return Valore(GetParameters(Applicazione, If(Gruppo, ""), UseUser), Codice)
	End Function

	Public Function GetParameter(ByRef DB As OdbcConnection, ByVal Codice As String, ByVal Gruppo As String, ByVal Applicazione As String, ByVal UseUser As Boolean) As String
		Return Valore(GetParameters(DB, Applicazione, If(Gruppo, ""), UseUser), Codice)
	End Function

	Private Shared Function Valore(ByVal Diz As Dictionary(Of String, String), ByVal Codice As String) As String
		If Diz Is Nothing OrElse Not Diz.ContainsKey(Codice) Then Return ""
		Return Diz(Codice)
	End Function

	Public Function GetFunctions(ByVal Applicazione As String) As Dictionary(Of String, String)
		Return GetFunctions(Applicazione, "", True)
	End Function

	Public Function GetUserModules(ByVal Applicazione As String, Optional ByVal UseUser As Boolean = True, Optional ByVal ExcludeDefaultApps As Boolean = False) As Dictionary(Of String, String)
		Try
			Using DB As New OdbcConnection(Login.DBString)
				DB.Open()
				Return GetUserModules(DB, Applicazione, UseUser, ExcludeDefaultApps)
			End Using
		Catch ex As Exception
			LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function

	''' <summary>Enabled modules of an application for the company (company-wide rows of pw_accessi_mod).</summary>
	Public Function GetCompanyModules(ByVal Azienda As String, ByVal Applicazione As String) As Dictionary(Of String, String)
		Try
			Using DB As New OdbcConnection(Login.DBString)
				DB.Open()
				Return GetCompanyModules(DB, Azienda, Applicazione)
			End Using
		Catch ex As Exception
			LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function

	Public Function GetCompanyModules(ByRef DB As OdbcConnection, ByVal Azienda As String, ByVal Applicazione As String) As Dictionary(Of String, String)
		Return GetUserModules(DB, Azienda, "", "", Applicazione, False)
	End Function

	Public Function ControlloAutorizzazioneModulo(ByVal Applicazione As String, ByVal Modulo As String) As Boolean
		Try
			Using DB As New OdbcConnection(Login.DBString)
				DB.Open()
				Return ControlloAutorizzazioneModulo(DB, Applicazione, Modulo)
			End Using
		Catch ex As Exception
			LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function

	''' <summary>True when the logged user (or the given company, group and user) has at least one enabled module of the application.</summary>
	Public Function ControlloAutorizzazioneApplicazione(ByVal Applicazione As String) As Boolean
		Dim Moduli As Dictionary(Of String, String) = GetUserModules(Applicazione, True)
		Return Moduli IsNot Nothing AndAlso Moduli.Count > 0
	End Function

	Public Function ControlloAutorizzazioneApplicazione(ByRef DB As OdbcConnection, ByVal Applicazione As String, ByVal Utente As String, ByVal Gruppo As String, ByVal Azienda As String) As Boolean
		Dim Moduli As Dictionary(Of String, String) = GetUserModules(DB, Azienda, Gruppo, Utente, Applicazione, True)
		Return Moduli IsNot Nothing AndAlso Moduli.Count > 0
	End Function

	''' <summary>True for the system administrator user and for members of the ADMIN group.</summary>
	Public ReadOnly Property IsAdmin As Boolean
		Get
			If Login Is Nothing Then Return False
			Return String.Equals(Login.Utente, "admin", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(Login.Gruppo, "admin", StringComparison.OrdinalIgnoreCase) _
				OrElse Login.TipoUtente = TipologiaUtente.Sistema
		End Get
	End Property

	''' <summary>Page configuration (an_app_conf row with an ASCX) of page Pagina of an application; empty when none.</summary>
	Public Function GetApplicationPageConfiguration(ByVal Applicazione As String, ByVal Pagina As Integer) As ApplicationPageConfiguration
		Try
			Using DB As New OdbcConnection(Login.DBString)
				DB.Open()
				Return GetApplicationPageConfiguration(DB, Nothing, Applicazione, Pagina)
			End Using
		Catch ex As Exception
			LogRecord(ex, Login.Utente)
			Return New ApplicationPageConfiguration
		End Try
	End Function

	Public Function GetApplicationPageConfiguration(ByRef DB As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Applicazione As String, ByVal Pagina As Integer) As ApplicationPageConfiguration
		Dim Conf As New ApplicationPageConfiguration
		Try
			Dim Cmd As New OdbcCommand("SELECT PROGRAMMA, TITLE, TITLETAB, ASCX FROM an_app_conf WHERE PROGRAMMA=? AND PAGINA=? AND COALESCE(STATO,'')='' AND COALESCE(ASCX,'')<>'' ORDER BY ID", DB, DBTran)
			Cmd.Parameters.AddWithValue("@PROGRAMMA", (Applicazione & "").Trim)
			Cmd.Parameters.AddWithValue("@PAGINA", Pagina)
			Using R As OdbcDataReader = Cmd.ExecuteReader()
				If R.Read() Then
					Conf.Applicazione = R("PROGRAMMA") & ""
					Conf.Title = R("TITLE") & ""
					Conf.TitleTab = R("TITLETAB") & ""
					Conf.Ascx = R("ASCX") & ""
				End If
			End Using
		Catch ex As Exception
			LogRecord(ex, Login.Utente)
		End Try
		Return Conf
	End Function

	''' <summary>Icon of an application module (an_app_desc), "" when none.</summary>
	Public Function GetApplicationIcon(ByVal Applicazione As String, ByVal Modulo As String) As String
		Try
			Using DB As New OdbcConnection(Login.DBString)
				DB.Open()
				Return RecuperaModuloApplicazione(DB, Nothing, Applicazione, Modulo).Icona & ""
			End Using
		Catch ex As Exception
			LogRecord(ex, Login.Utente)
			Return ""
		End Try
	End Function

	''' <summary>Topics of an_app_argo by order, each with the applications the user reaches (GetApplication); with SoloConApplicazioni topics without any are left out.</summary>
	Public Function GetArgumentsList(ByRef DB As OdbcConnection, Optional ByVal SoloConApplicazioni As Boolean = True) As SortedList
		Dim Lista As New SortedList
		Try
			Dim Tab As New DataTable
			Call New OdbcDataAdapter("SELECT CODICE, DESCRIZIONE, ORDINE, CLASSE FROM an_app_argo WHERE COALESCE(STATO,'')=''", DB).Fill(Tab)
			For Each R As DataRow In Tab.Rows
				Dim A As New AgomentAppList With {.codArgo = R("CODICE") & "", .descArgo = R("DESCRIZIONE") & "", .classe = R("CLASSE") & ""}
				A.listApplist = If(GetApplication(DB, A.codArgo, filtraMobile.tutti), New ArrayList)
				If SoloConApplicazioni AndAlso A.listApplist.Count = 0 Then Continue For
				Dim Ordine As Integer
				Integer.TryParse(R("ORDINE") & "", Ordine)
				Lista(Ordine.ToString("D6") & "_" & A.codArgo) = A
			Next
		Catch ex As Exception
			LogRecord(ex, Login.Utente)
		End Try
		Return Lista
	End Function
#End Region

#Region "Script del desktop"
	''' <summary>JavaScript that opens Url in a new tab of the desktop (Url is written inside a single-quoted JS string).</summary>
	Public Function CreaScriptCambioTab(ByVal Url As String, Optional ByVal Titolo As String = "") As String
		Return "top.AggiornamentoHeader('nuovatab','" & Url & "','" & HttpUtility.JavaScriptStringEncode(Titolo & "") & "','','','','" & HttpUtility.JavaScriptStringEncode(Login.Azienda & "") & "','" & HttpUtility.JavaScriptStringEncode(Login.Gruppo & "") & "');"
	End Function

	Public Function CreaScriptCambioTab(ByVal Applicazione As String, ByVal Pagina As Integer) As String
		Return CreaScriptCambioTab("default.aspx?app=" & HttpUtility.UrlEncode(Applicazione & "") & "&page=" & Pagina)
	End Function

	''' <summary>JavaScript that renames the current tab of the desktop.</summary>
	Public Function CreaScriptAggirnaTab(ByVal Titolo As String, ByVal Descrizione As String, Optional ByVal Icona As String = "") As String
		Dim J = Function(s As String) HttpUtility.JavaScriptStringEncode(s & "")
		Return "top.AggiornamentoHeader('aggiornatab','" & J(Login.SessionID) & "','" & J(Titolo) & "','" & J(Descrizione) & "','" & J(Icona) & "','','" & J(Login.Azienda) & "','" & J(Login.Gruppo) & "');"
	End Function

	''' <summary>Query string of the request (Form and QueryString values, URL-encoded) without the keys in Escludi.</summary>
	Public Function CloneHttpRequest(ByVal Request As HttpRequest, ByVal Escludi As ArrayList) As String
		Dim Parti As New List(Of String)
		Dim Visti As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
		For Each Coll As Specialized.NameValueCollection In {Request.QueryString, Request.Form}
			For Each K As String In Coll.AllKeys
				If K Is Nothing OrElse Visti.Contains(K) OrElse (Escludi IsNot Nothing AndAlso Escludi.Cast(Of Object).Any(Function(e) String.Equals(e & "", K, StringComparison.OrdinalIgnoreCase))) Then Continue For
				Visti.Add(K)
				Parti.Add(HttpUtility.UrlEncode(K) & "=" & HttpUtility.UrlEncode(Coll(K)))
			Next
		Next
		Return HttpUtility.JavaScriptStringEncode(String.Join("&", Parti))
	End Function

	''' <summary>Gives a note TextBox multi-line behaviour: wrapping, and a maxlength check for browsers that ignore it on textareas.</summary>
	Public Sub AssegnaAttributiTextNota(ByVal Testo As Web.UI.WebControls.TextBox)
		Testo.TextMode = Web.UI.WebControls.TextBoxMode.MultiLine
		Testo.Wrap = True
		If Testo.MaxLength > 0 Then Testo.Attributes("onkeyup") = "if(this.value.length>" & Testo.MaxLength & ")this.value=this.value.substring(0," & Testo.MaxLength & ");"
	End Sub

	''' <summary>CSS class of the icon of a document from its MIME type or extension.</summary>
	Public Function CalcolaCssIconaDocumento(ByVal Mime As String) As String
		Dim M As String = (Mime & "").Trim.ToLower
		If IsImage(M) Then Return "IconaImmagine"
		If M.Contains("pdf") Then Return "IconaPdf"
		If M.Contains("word") OrElse M.EndsWith("doc") OrElse M.EndsWith("docx") Then Return "IconaWord"
		If M.Contains("excel") OrElse M.Contains("spreadsheet") OrElse M.EndsWith("xls") OrElse M.EndsWith("xlsx") OrElse M.EndsWith("csv") Then Return "IconaExcel"
		If M.Contains("zip") OrElse M.Contains("compressed") Then Return "IconaZip"
		If M.StartsWith("text") OrElse M.EndsWith("txt") Then Return "IconaTesto"
		Return "IconaDocumento"
	End Function

	Public Shared Function IsImage(ByVal MimeOEstensione As String) As Boolean
		Dim M As String = (MimeOEstensione & "").Trim.ToLower.TrimStart("."c)
		Return M.StartsWith("image/") OrElse {"jpg", "jpeg", "png", "gif", "bmp", "tif", "tiff", "svg", "webp", "ico"}.Contains(M)
	End Function

	''' <summary>Screen values kept in the session per screen and company, so that a screen reopens with its last filters.</summary>
	Public Shared Sub SalvaValoriSchermata(ByVal Valori As Specialized.NameValueCollection, ByVal Schermata As String, ByVal Login As StrutturaLogin, ByVal Session As SessionState.HttpSessionState)
		Session("VALORISCHERMATA_" & Login.Azienda & "_" & Schermata) = New Specialized.NameValueCollection(Valori)
	End Sub

	''' <summary>Values of Nomi: from the request when it carries them, else the ones saved for the screen.</summary>
	Public Shared Function RecuperaValoriSchermata(ByVal Nomi As IEnumerable(Of String), ByVal Schermata As String, ByVal Login As StrutturaLogin, ByVal Request As HttpRequest, ByVal Session As SessionState.HttpSessionState) As Specialized.NameValueCollection
		Dim Salvati = TryCast(Session("VALORISCHERMATA_" & Login.Azienda & "_" & Schermata), Specialized.NameValueCollection)
		Dim Valori As New Specialized.NameValueCollection
		For Each N As String In Nomi
			Valori(N) = If(Request(N), If(Salvati Is Nothing, Nothing, Salvati(N)))
		Next
		Return Valori
	End Function

	''' <summary>
	''' Reads the instant message for a user from MessaggiIstantaneiPath: the first of the files Utente, Azienda_Gruppo and
	''' GruppoAzienda (.msg) that exists; lines: type, title, date-time, sender, then the text. A user's file is removed once read.
	''' </summary>
	Public Function RecuperaMessaggioIstantaneo(ByVal GruppoAzienda As String, ByVal Utente As String, ByVal Gruppo As String, ByVal Azienda As String, ByRef Tipo As TipoMessaggioIstantaneo, ByRef Titolo As String, ByRef Descrizione As String, ByRef DataOra As String, ByRef Mittente As String) As Boolean
		Try
			For Each Nome As String In {Utente, Azienda & "_" & Gruppo, GruppoAzienda}
				Dim F As String = Path.Combine(PercorsoLocale(Login.MessaggiIstantaneiPath), Nome & ".msg")
				If Not File.Exists(F) Then Continue For
				Dim Righe As String() = File.ReadAllLines(F)
				If Righe.Length < 5 Then Continue For
				Dim T As Integer
				If Integer.TryParse(Righe(0), T) Then Tipo = CType(T, TipoMessaggioIstantaneo)
				Titolo = Righe(1) : DataOra = Righe(2) : Mittente = Righe(3)
				Descrizione = String.Join(Environment.NewLine, Righe.Skip(4))
				If Nome = Utente Then File.Delete(F)
				Exit For
			Next
			Return True
		Catch ex As Exception
			LogRecord(ex, Utente)
			Return False
		End Try
	End Function
#End Region

#Region "Conversioni"
	''' <summary>
	''' Converts Valore from currency Valuta to the company currency with the latest rate of an_cambi on or before Data
	''' (rate = units of Valuta per unit of company currency). Cambio receives the rate, 0 when none is found (then -1 is returned).
	''' </summary>
	Public Function CambioValuta(ByRef DB As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal ValutaAzienda As String, ByVal Valuta As String, ByVal Data As Object, ByVal Valore As Decimal, ByRef Cambio As Decimal) As Decimal
		Try
			Cambio = 0
			If String.Equals((ValutaAzienda & "").Trim, (Valuta & "").Trim, StringComparison.OrdinalIgnoreCase) OrElse (Valuta & "").Trim = "" Then
				Cambio = 1
				Return Valore
			End If
			Dim Giorno As Integer = If(TypeOf Data Is Date, CInt(CDate(Data).ToString("yyyyMMdd")), CInt(Val(Data & "")))
			Dim Cmd As New OdbcCommand("SELECT CAMBIO FROM an_cambi WHERE VALUTA=? AND DATA<=? ORDER BY DATA DESC", DB, DBTran)
			Cmd.Parameters.AddWithValue("@VALUTA", Valuta.Trim)
			Cmd.Parameters.AddWithValue("@DATA", Giorno)
			Dim R As Object = Cmd.ExecuteScalar()
			If R Is Nothing OrElse IsDBNull(R) OrElse CDec(R) = 0 Then Return -1
			Cambio = CDec(R)
			Return Valore / Cambio
		Catch ex As Exception
			LogRecord(ex, Login.Utente)
			Cambio = 0
			Return -1
		End Try
	End Function

	Public Function CambioValuta(ByRef DB As OdbcConnection, ByVal ValutaAzienda As String, ByVal Valuta As String, ByVal Data As Object, ByVal Valore As Decimal, ByRef Cambio As Decimal) As Decimal
		Return CambioValuta(DB, Nothing, ValutaAzienda, Valuta, Data, Valore, Cambio)
	End Function

	Public Function CambioValuta(ByVal ValutaAzienda As String, ByVal Valuta As String, ByVal Data As Object, ByVal Valore As Decimal, ByRef Cambio As Decimal) As Decimal
		Using DB As New OdbcConnection(Login.DBAziendaString)
			DB.Open()
			Return CambioValuta(DB, Nothing, ValutaAzienda, Valuta, Data, Valore, Cambio)
		End Using
	End Function

	''' <summary>Weight in kilograms: Peso times the CAMBIO of its unit in an_unitmisurapeso (KG when blank, factor 1 when unknown); -1 on error.</summary>
	Public Function ConversionePesoProdotti(ByRef DB As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal UM As String, ByVal Peso As Decimal) As Decimal
		Try
			Dim Cmd As New OdbcCommand("SELECT CAMBIO FROM an_unitmisurapeso WHERE CODICE=?", DB, DBTran)
			Cmd.Parameters.AddWithValue("@CODICE", If((UM & "").Trim = "", "KG", UM.Trim))
			Dim R As Object = Cmd.ExecuteScalar()
			Return Peso * If(R Is Nothing OrElse IsDBNull(R), 1D, CDec(R))
		Catch ex As Exception
			LogRecord(ex, Login.Utente)
			Return -1
		End Try
	End Function

	Public Function ConversionePesoProdotti(ByRef DB As OdbcConnection, ByVal UM As String, ByVal Peso As Decimal) As Decimal
		Return ConversionePesoProdotti(DB, Nothing, UM, Peso)
	End Function

	Public Function ConversionePesoProdotti(ByVal UM As String, ByVal Peso As Decimal) As Decimal
		Using DB As New OdbcConnection(Login.DBAziendaString)
			DB.Open()
			Return ConversionePesoProdotti(DB, Nothing, UM, Peso)
		End Using
	End Function

	''' <summary>Margin on the price, in percent: (price - cost) / price * 100; 0 for a zero price.</summary>
	Public Shared Function ValueMargin(ByVal Prezzo As Decimal, ByVal Costo As Decimal) As Decimal
		Return If(Prezzo = 0, 0D, Math.Round((Prezzo - Costo) / Prezzo * 100, 2))
	End Function

	''' <summary>Mark-up on the cost, in percent: (price - cost) / cost * 100; 0 for a zero cost.</summary>
	Public Shared Function ValueMarkUp(ByVal Prezzo As Decimal, ByVal Costo As Decimal) As Decimal
		Return If(Costo = 0, 0D, Math.Round((Prezzo - Costo) / Costo * 100, 2))
	End Function
#End Region

#Region "Stringhe"
	Public Function ValidateString(ByVal Value As String) As String
		Return ValidateString(Value, MatchType.SQL)
	End Function

	Public Function SendMail(ByVal Sender As String, ByVal TORecipient As String, ByVal CCRecipient As String, ByVal BCCRecipient As String, ByVal SMTP As String, ByVal SMTPUser As String, ByVal SMTPPassword As String, ByVal SMTPPort As String, ByVal SMTPSSL As Boolean, ByVal Body As String, ByVal IsBodyHtml As Boolean, ByVal Subject As String) As Boolean
		Return SendMail(Sender, TORecipient, CCRecipient, BCCRecipient, SMTP, SMTPUser, SMTPPassword, SMTPPort, SMTPSSL, Body, IsBodyHtml, Subject, Nothing)
	End Function

	Public Function IsEMail(ByVal Indirizzo As String) As Boolean
		Return Text.RegularExpressions.Regex.IsMatch((Indirizzo & "").Trim, "^[^@\s;,]+@[^@\s;,]+\.[A-Za-z]{2,}$")
	End Function

	''' <summary>Italian VAT number check (11 digits, Luhn-style check digit); for other nations only letters and digits, 2 to 15.</summary>
	Public Function IsPartitaIva(ByRef DB As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal PartitaIva As String, ByVal Nazione As Object) As Boolean
		Dim P As String = (PartitaIva & "").Trim.ToUpper
		If Not NazioneItalia(Nazione) Then Return Text.RegularExpressions.Regex.IsMatch(P, "^[A-Z0-9]{2,15}$")
		If P.StartsWith("IT") Then P = P.Substring(2)
		If Not Text.RegularExpressions.Regex.IsMatch(P, "^\d{11}$") Then Return False
		Dim S As Integer = 0
		For i As Integer = 0 To 9
			Dim c As Integer = AscW(P(i)) - 48
			If i Mod 2 = 1 Then c = If(c * 2 > 9, c * 2 - 9, c * 2)
			S += c
		Next
		Return (10 - S Mod 10) Mod 10 = AscW(P(10)) - 48
	End Function

	Public Function IsPartitaIva(ByRef DB As OdbcConnection, ByVal PartitaIva As String, ByVal Nazione As Object) As Boolean
		Return IsPartitaIva(DB, Nothing, PartitaIva, Nazione)
	End Function

	''' <summary>Italian fiscal code check (16 characters with check letter, or 11-digit VAT form); other nations: non-empty. Persona: the person kind (F, G, P) the caller names.</summary>
	Public Function IsCodeFiscale(ByRef DB As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal CodiceFiscale As String, ByVal Nazione As Object, Optional ByVal Persona As String = "") As Boolean
		Dim C As String = (CodiceFiscale & "").Trim.ToUpper
		If Not NazioneItalia(Nazione) Then Return C <> ""
		If C.Length = 11 Then Return IsPartitaIva(DB, DBTran, C, Nazione)
		If Not Text.RegularExpressions.Regex.IsMatch(C, "^[A-Z0-9]{15}[A-Z]$") Then Return False
		Dim Dispari As Integer() = {1, 0, 5, 7, 9, 13, 15, 17, 19, 21, 2, 4, 18, 20, 11, 3, 6, 8, 12, 14, 16, 10, 22, 25, 24, 23}
		Dim S As Integer = 0
		For i As Integer = 0 To 14
			Dim v As Integer = If(Char.IsDigit(C(i)), AscW(C(i)) - 48, AscW(C(i)) - 65)
			S += If(i Mod 2 = 0, Dispari(v), v)
		Next
		Return ChrW(65 + S Mod 26) = C(15)
	End Function

	Private Shared Function NazioneItalia(ByVal Nazione As Object) As Boolean
		Dim N As String = (Nazione & "").Trim.ToUpper
		Return N = "" OrElse N = "0" OrElse N = "82" OrElse N = "IT" OrElse N = "ITA"
	End Function

	Public Function StringStartWithFromStringCollection(ByVal Testo As String, ByVal Lista As StringCollection) As Boolean
		Return Lista IsNot Nothing AndAlso Lista.Cast(Of String).Any(Function(s) (Testo & "").StartsWith(s & ""))
	End Function

	Public Function StringEndWithFromStringCollection(ByVal Testo As String, ByVal Lista As StringCollection) As Boolean
		Return Lista IsNot Nothing AndAlso Lista.Cast(Of String).Any(Function(s) (Testo & "").EndsWith(s & ""))
	End Function

	''' <summary>First position in Testo of any string of Lista, -1 when none occurs.</summary>
	Public Function StringIndexOfFromStringCollection(ByVal Testo As String, ByVal Lista As StringCollection) As Integer
		Dim Pos As Integer = -1
		If Lista Is Nothing Then Return -1
		For Each S As String In Lista
			Dim i As Integer = (Testo & "").IndexOf(S & "")
			If i >= 0 AndAlso (Pos < 0 OrElse i < Pos) Then Pos = i
		Next
		Return Pos
	End Function

	Public Function SplitToStrings(ByVal Testo As String, ByVal Separatore As String) As String()
		Return (Testo & "").Split({Separatore}, StringSplitOptions.None)
	End Function

	''' <summary>Joins Parti with Sep, escaping Sep and Escape inside each part with Escape, so the result splits back unambiguously.</summary>
	Public Shared Function SafeJoin(ByVal Parti As String(), ByVal Sep As Char, ByVal Escape As Char) As String
		Return String.Join(Sep, Parti.Select(Function(p) (p & "").Replace(Escape.ToString, Escape & Escape).Replace(Sep.ToString, Escape & Sep)))
	End Function

	''' <summary>Password strength 0-5: one point each for length 8+, lower case, upper case, digit, other character.</summary>
	Public Shared Function CalcPwdComplexity(ByVal Password As String) As Integer
		Dim P As String = Password & ""
		Return {P.Length >= 8, P.Any(AddressOf Char.IsLower), P.Any(AddressOf Char.IsUpper), P.Any(AddressOf Char.IsDigit), P.Any(Function(c) Not Char.IsLetterOrDigit(c))}.Count(Function(b) b)
	End Function

	Public Function GenerateStrongPassword(ByVal Lunghezza As Integer) As String
		Dim Gruppi As String() = {"abcdefghijkmnopqrstuvwxyz", "ABCDEFGHJKLMNPQRSTUVWXYZ", "23456789", "!$%&*+-_=?@#"}
		Dim Tutti As String = String.Concat(Gruppi)
		Dim Caratteri As New List(Of Char)
		Using Rng As RandomNumberGenerator = RandomNumberGenerator.Create()
			Dim Caso = Function(n As Integer)
						   Dim B(3) As Byte
						   Rng.GetBytes(B)
						   Return CInt(BitConverter.ToUInt32(B, 0) Mod CUInt(n))
					   End Function
			For i As Integer = 0 To Math.Max(Lunghezza, 4) - 1
				Dim G As String = If(i < Gruppi.Length, Gruppi(i), Tutti)
				Caratteri.Insert(Caso(Caratteri.Count + 1), G(Caso(G.Length)))
			Next
		End Using
		Return New String(Caratteri.ToArray())
	End Function

	Public Function GenerateRandomHEXColor(Optional ByVal Chiaro As Boolean = False) As String
		Dim R As New Random()
		Dim Min As Integer = If(Chiaro, 128, 0)
		Return String.Format("#{0:X2}{1:X2}{2:X2}", R.Next(Min, 256), R.Next(Min, 256), R.Next(Min, 256))
	End Function

	Public Function CreaNavigatorXML(ByVal FileXml As String) As Xml.XPath.XPathNavigator
		Return New Xml.XPath.XPathDocument(PercorsoLocale(FileXml)).CreateNavigator()
	End Function
#End Region

#Region "AES"
	Private Shared Function ChiaveAES(ByVal Password As String, ByVal Dimensione As AESKeySize) As Byte()
		Return SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(Password & ""))
	End Function

	''' <summary>AES-256-CBC of the UTF-8 text with a key hashed from Password and a random IV written before the cipher text; URL-safe Base64.</summary>
	Public Function AES_Encrypt(ByVal Testo As String, ByVal Password As String, Optional ByVal Dimensione As AESKeySize = AESKeySize.AES256) As String
		Return AES_CryptB64String(Testo, Password, True)
	End Function

	Public Function AES_Decrypt(ByVal Testo As String, ByVal Password As String, Optional ByVal Dimensione As AESKeySize = AESKeySize.AES256) As String
		Return AES_DecryptB64String(Testo, Password, True)
	End Function

	''' <summary>Base64 of IV + AES-256-CBC cipher text; UrlSafe writes the URL variant (- and _, no padding).</summary>
	Public Shared Function AES_CryptB64String(ByVal Testo As String, ByVal Password As String, ByVal UrlSafe As Boolean) As String
		Using A As Aes = Aes.Create()
			A.Key = ChiaveAES(Password, AESKeySize.AES256)
			A.GenerateIV()
			Dim Dati As Byte() = Encoding.UTF8.GetBytes(Testo & "")
			Dim Cifrato As Byte() = A.CreateEncryptor().TransformFinalBlock(Dati, 0, Dati.Length)
			Dim B64 As String = Convert.ToBase64String(A.IV.Concat(Cifrato).ToArray())
			Return If(UrlSafe, B64.TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c), B64)
		End Using
	End Function

	Public Shared Function AES_DecryptB64String(ByVal Testo As String, ByVal Password As String, ByVal UrlSafe As Boolean) As String
		Dim B64 As String = (Testo & "").Trim.Replace("-"c, "+"c).Replace("_"c, "/"c).Replace(" "c, "+"c)
		B64 = B64.PadRight(B64.Length + (4 - B64.Length Mod 4) Mod 4, "="c)
		Dim Dati As Byte() = Convert.FromBase64String(B64)
		Using A As Aes = Aes.Create()
			A.Key = ChiaveAES(Password, AESKeySize.AES256)
			A.IV = Dati.Take(16).ToArray()
			Return Encoding.UTF8.GetString(A.CreateDecryptor().TransformFinalBlock(Dati, 16, Dati.Length - 16))
		End Using
	End Function
#End Region

#Region "Login ed eseguibili"
	''' <summary>Login for background executables: the web.config settings (overridden by Impostazioni) on company Azienda, as user Utente.</summary>
	Public Function CaricaLoginEseguibili(ByVal Azienda As String, ByVal Impostazioni As Hashtable, ByVal Utente As String) As StrutturaLogin
		Dim Settings As New Specialized.NameValueCollection(ConfigurationManager.AppSettings)
		If Impostazioni IsNot Nothing Then
			For Each K As DictionaryEntry In Impostazioni
				Settings(K.Key & "") = K.Value & ""
			Next
		End If
		Dim L As StrutturaLogin = CaricaLoginWebConfigDaAzienda(Settings, Azienda)
		If L IsNot Nothing AndAlso (Utente & "") <> "" Then L.Utente = Utente
		Return L
	End Function

	''' <summary>User working in a session (its tab's pw_user_session row) with the name from an_utenti in DescrizioneUtente; empty fields when unknown.</summary>
	Public Function RecuperaInformazioniLogin(ByVal SessionID As String) As StrutturaLogin
		Dim L As New StrutturaLogin With {.SessionID = SessionID}
		Try
			Using DB As New OdbcConnection(Login.DBString)
				DB.Open()
				Dim Cmd As New OdbcCommand("SELECT s.UTENTE, u.NOME, u.COGNOME FROM pw_user_session s LEFT JOIN an_utenti u ON u.CODICE=s.UTENTE WHERE s.CHIAVE=?", DB)
				Cmd.Parameters.AddWithValue("@SESSIONID", SessionID & "")
				Using R As OdbcDataReader = Cmd.ExecuteReader()
					If R.Read() Then
						L.Utente = R("UTENTE") & ""
						L.NomeUtente = R("NOME") & ""
						L.CognomeUtente = R("COGNOME") & ""
						L.DescrizioneUtente = (L.NomeUtente & " " & L.CognomeUtente).Trim
						If L.DescrizioneUtente = "" Then L.DescrizioneUtente = L.Utente
					End If
				End Using
			End Using
		Catch ex As Exception
			LogRecord(ex, Login.Utente)
		End Try
		Return L
	End Function

	''' <summary>ok when a process runs the executable at Percorso, codeNo when none does, codeErrore on error.</summary>
	Public Function CheckExeRunnig(ByVal Percorso As String) As stResult
		Try
			Dim Nome As String = Path.GetFileNameWithoutExtension(PercorsoLocale(Percorso))
			Return If(Process.GetProcessesByName(Nome).Length > 0, stResult.ok, stResult.codeNo)
		Catch ex As Exception
			LogRecord(ex, Login.Utente)
			Return stResult.codeErrore
		End Try
	End Function

	''' <summary>Starts a job executable with job key, job code and company before its parameters, as the given Windows user when one is set.</summary>
	Public Function lanciaExe(ByVal kJob As Integer, ByVal CodiceJob As String, ByVal Ditta As String, ByVal Percorso As String, ByVal Utente As String, ByVal Password As String, ByVal Nascosto As Boolean, ByVal Parametri As String) As Boolean
		Try
			Dim Info As New ProcessStartInfo(PercorsoLocale(Percorso), String.Join(" ", kJob, CodiceJob, Ditta, Parametri).Trim) With {.UseShellExecute = False, .CreateNoWindow = Nascosto}
			If (Utente & "") <> "" Then
				Info.UserName = Utente
				Info.Password = New System.Security.SecureString()
				For Each C As Char In Password & ""
					Info.Password.AppendChar(C)
				Next
			End If
			Process.Start(Info)
			Return True
		Catch ex As Exception
			LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function

	''' <summary>Saves an uploaded stream in Cartella under a unique name (the original name with a time stamp); returns the full path, "" on error.</summary>
	Public Function SalvaAllegatoTemporaneo(ByVal Contesto As Object, ByVal NomeFile As String, ByVal Cartella As String, ByVal Dati As Stream) As String
		Try
			Dim Nome As String = ValidateString(Path.GetFileName(NomeFile & ""), MatchType.fileName)
			Dim Destinazione As String = Path.Combine(PercorsoLocale(Cartella), Path.GetFileNameWithoutExtension(Nome) & "_" & Now.ToString("yyyyMMddHHmmssfff") & Path.GetExtension(Nome))
			Using F As FileStream = File.Create(Destinazione)
				Dati.CopyTo(F)
			End Using
			Return Destinazione
		Catch ex As Exception
			LogRecord(ex, Login.Utente)
			Return ""
		End Try
	End Function
#End Region

End Class
