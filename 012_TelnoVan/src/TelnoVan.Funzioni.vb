' Shared helpers for the TelnoVan class: a daily tab-separated log file, single-value and list
' reads over ODBC, a replace of one function-permission row, SQL literal escaping, link markup and
' per-company folder creation. Most of them read the current Login for the user, language,
' database type and base paths. Read helpers catch their own exceptions, log them through
' LogRecord and return Nothing, "", an empty result or what was read before the error. HLSColor
' converts a colour to hue, lightness and saturation, then back to RGB with a new lightness.
Imports System.Data.Odbc
Imports System.IO

Partial Public Class TelnoVan

#Region "Log"
	''' <summary>
	''' Shared, so one lock serializes appends from every TelnoVan instance in the process to the
	''' same daily file.
	''' </summary>
	Private Shared ReadOnly LogLock As New Object

	''' <summary>Appends one line to the day's log file in the LOG folder under RootPath (the system temp folder when RootPath is not set).</summary>
	Public Sub LogRecord(ByVal Source As String, ByVal Message As String, ByVal Level As LogLevel, Optional ByVal User As String = "")
		Try
			Dim Cartella As String = Path.Combine(If(Login Is Nothing OrElse String.IsNullOrEmpty(Login.RootPath), Path.GetTempPath(), Login.RootPath), "LOG")
			Directory.CreateDirectory(Cartella)
			' Each entry is one line of timestamp, level, user, source and message separated by
			' tabs; line breaks in the message become spaces, so a stack trace still fits on one
			' line.
			Dim Riga As String = String.Format("{0:yyyy-MM-dd HH:mm:ss}" & vbTab & "{1}" & vbTab & "{2}" & vbTab & "{3}" & vbTab & "{4}", Now, Level, User, Source, (Message & "").Replace(vbCrLf, " ").Replace(vbLf, " "))
			SyncLock LogLock
				' The file name carries the current day, so a new file starts each day;
				' AppendAllText creates the file if it is missing.
				File.AppendAllText(Path.Combine(Cartella, "PWNET_" & Now.ToString("yyyyMMdd") & ".log"), Riga & Environment.NewLine)
			End SyncLock
		Catch
			' a log that cannot be written must not break the caller
		End Try
	End Sub

	''' <summary>
	''' VB prefers this overload over the one with an optional User for three-argument calls, so
	''' those calls log the logged-in user, or "" when there is no Login.
	''' </summary>
	Public Sub LogRecord(ByVal Source As String, ByVal Message As String, ByVal Level As LogLevel)
		LogRecord(Source, Message, Level, If(Login Is Nothing, "", Login.Utente))
	End Sub

	Public Sub LogRecord(ByVal ex As Exception, ByVal User As String, Optional ByVal Level As LogLevel = LogLevel.Error)
		If ex Is Nothing Then Return
		' The source field joins the exception source with the failing method's name; the stack
		' trace goes into the message and is flattened by the main overload.
		LogRecord(ex.Source & " " & If(ex.TargetSite Is Nothing, "", ex.TargetSite.Name), ex.Message & " " & ex.StackTrace, Level, User)
	End Sub

	Public Sub LogRecord(ByVal ex As Exception)
		LogRecord(ex, If(Login Is Nothing, "", Login.Utente))
	End Sub

	Public Sub LogRecord(ByVal Message As String, ByVal User As String)
		' Logs at Info level with an empty source.
		LogRecord("", Message, LogLevel.Info, User)
	End Sub
#End Region

#Region "Lettura valori"
	''' <summary>
	''' Value of ValueField in the row of Table whose CodeField is Code, with the extra Filters, the
	''' company filter (Ditta, on DITTA), STATO when Stato is given and ANNO when Anno is above 0.
	''' Nothing when no row matches.
	''' </summary>
	Public Function GetCodeValue(ByRef DB As OdbcConnection, ByVal Table As String, ByVal Code As String, Optional ByVal CodeField As String = "CODICE", Optional ByVal ValueField As String = "DESCRIZIONE", Optional ByVal ReturnString As Boolean = True, Optional ByVal Filters As StringCollection = Nothing, Optional ByVal Stato As String = "", Optional ByVal Anno As Integer = -1) As Object
		' Runs on the caller's connection with no transaction.
		Return GetCodeValue(DB, Nothing, Table, Code, CodeField, ValueField, ReturnString, Filters, Stato, Anno)
	End Function

	Public Function GetCodeValue(ByVal DBString As String, ByVal Table As String, ByVal Code As String, Optional ByVal CodeField As String = "CODICE", Optional ByVal ValueField As String = "DESCRIZIONE", Optional ByVal ReturnString As Boolean = True, Optional ByVal Filters As StringCollection = Nothing, Optional ByVal Stato As String = "", Optional ByVal Anno As Integer = -1) As Object
		' Opens a private connection that is closed when the Using block ends, after the value has
		' been read.
		Using DB As New OdbcConnection(DBString)
			DB.Open()
			Return GetCodeValue(DB, Nothing, Table, Code, CodeField, ValueField, ReturnString, Filters, Stato, Anno)
		End Using
	End Function

	Public Function GetCodeValue(ByRef DB As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Table As String, ByVal Code As String, Optional ByVal CodeField As String = "CODICE", Optional ByVal ValueField As String = "DESCRIZIONE", Optional ByVal ReturnString As Boolean = True, Optional ByVal Filters As StringCollection = Nothing, Optional ByVal Stato As String = "", Optional ByVal Anno As Integer = -1) As Object
		Try
			Dim Cmd As New OdbcCommand("", DB, DBTran)
			' Table and field names go into the SQL text as given, while Code is sent as a
			' parameter. ODBC binds ? by position, so parameters are added in the same order as
			' their ? marks: code, then STATO, then ANNO.
			Dim SQL As String = "SELECT " & ValueField & " FROM " & Table & " WHERE " & CodeField & "=?"
			Cmd.Parameters.AddWithValue("@CODE", Code & "")
			If Filters IsNot Nothing Then
				For Each Filtro As String In Filters
					' Filters are added as plain SQL with no parameters; a filter with a ? mark
					' would shift the values bound to STATO and ANNO.
					If (Filtro & "").Trim <> "" Then SQL &= " AND " & Filtro
				Next
			End If
			If (Stato & "") <> "" Then
				SQL &= " AND STATO=?"
				Cmd.Parameters.AddWithValue("@STATO", Stato)
			End If
			If Anno > 0 Then
				SQL &= " AND ANNO=?"
				Cmd.Parameters.AddWithValue("@ANNO", Anno)
			End If
			Cmd.CommandText = SQL
			Dim Valore As Object = Cmd.ExecuteScalar()
			' ExecuteScalar gives Nothing when no row matches; a NULL column comes back as DBNull,
			' which the & "" below turns into "".
			If Valore Is Nothing Then Return Nothing
			If ReturnString Then Return Valore & ""
			Return Valore
		Catch ex As Exception
			LogRecord(ex, If(Login Is Nothing, "", Login.Utente))
			' An error also returns Nothing, so callers cannot tell a failed query from a missing
			' row.
			Return Nothing
		End Try
	End Function

	''' <summary>Company parameters (an_aziende_param, CODICE → VALORE) of Azienda.</summary>
	Public Function caricaParametriAziendali(ByRef DB As OdbcConnection, ByVal Azienda As String) As Hashtable
		' Declared outside the Try, so an error partway through returns the parameters read so
		' far.
		Dim Parametri As New Hashtable
		Try
			Dim Cmd As New OdbcCommand("SELECT CODICE, VALORE FROM an_aziende_param WHERE DITTA=?", DB)
			Cmd.Parameters.AddWithValue("@DITTA", Azienda & "")
			Using Lettore As OdbcDataReader = Cmd.ExecuteReader()
				While Lettore.Read()
					' Codes are trimmed. If a code appears twice, the row read last wins.
					Parametri((Lettore("CODICE") & "").Trim) = Lettore("VALORE") & ""
				End While
			End Using
		Catch ex As Exception
			LogRecord(ex, "TelnoVan")
		End Try
		Return Parametri
	End Function

	''' <summary>
	''' Warehouses of the company that the user may not use, comma separated: every warehouse of
	''' an_magazzini missing from the user's LISTAMAGAAUTORIZZATI in an_utenti_maga. With no list for
	''' the user, every warehouse is allowed and the result is "".
	''' </summary>
	Public Function CaricaMagazziniNonAutorizzatiUtente(ByRef DBAzienda As OdbcConnection, ByRef DBSys As OdbcConnection, ByVal Azienda As String, ByVal Utente As String) As String
		Return CaricaMagazziniNonAutorizzatiUtente(DBAzienda, Nothing, DBSys, Nothing, Azienda, Utente)
	End Function

	Public Function CaricaMagazziniNonAutorizzatiUtente(ByRef DBAzienda As OdbcConnection, ByRef DBAziendaTran As OdbcTransaction, ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, ByVal Azienda As String, ByVal Utente As String) As String
		Try
			Dim Cmd As New OdbcCommand("SELECT LISTAMAGAAUTORIZZATI FROM an_utenti_maga WHERE DITTA=? AND UTENTE=?", DBAzienda, DBAziendaTran)
			Cmd.Parameters.AddWithValue("@DITTA", Azienda & "")
			Cmd.Parameters.AddWithValue("@UTENTE", Utente & "")
			' No row and an empty list both give "", which means every warehouse is allowed.
			Dim Lista As String = (Cmd.ExecuteScalar() & "").Trim
			If Lista = "" Then Return ""
			' Authorized codes are trimmed and matched ignoring case. For example, a list of "01,
			' 02" with warehouses 01, 02 and 03 returns "03".
			Dim Autorizzati As New HashSet(Of String)(Lista.Split(","c).Select(Function(m) m.Trim), StringComparer.OrdinalIgnoreCase)
			Cmd = New OdbcCommand("SELECT CODICE FROM an_magazzini WHERE DITTA=?", DBAzienda, DBAziendaTran)
			Cmd.Parameters.AddWithValue("@DITTA", Azienda & "")
			Dim NonAutorizzati As New List(Of String)
			Using Lettore As OdbcDataReader = Cmd.ExecuteReader()
				While Lettore.Read()
					Dim Codice As String = (Lettore("CODICE") & "").Trim
					If Not Autorizzati.Contains(Codice) Then NonAutorizzati.Add(Codice)
				End While
			End Using
			Return String.Join(",", NonAutorizzati)
		Catch ex As Exception
			LogRecord(ex, "TelnoVan")
			' An error also returns "", which reads the same as "every warehouse allowed".
			Return ""
		End Try
	End Function
#End Region

#Region "Applicazioni"
	''' <summary>Module record of an_app_desc (description in the login language, icon, url, topic, mobile flag); an empty structure when none.</summary>
	Public Function RecuperaModuloApplicazione(ByRef DB As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Applicazione As String, ByVal Modulo As String) As ModuloApplicazione
		Dim Modulo_ As New ModuloApplicazione
		Try
			' The ORDER BY puts a row in the login language first, and only that first row is
			' read; a row in another language is used only when none matches.
			Dim Cmd As New OdbcCommand("SELECT * FROM an_app_desc WHERE PROGRAMMA=? AND MODULO=? ORDER BY CASE WHEN LINGUA=? THEN 0 ELSE 1 END", DB, DBTran)
			Cmd.Parameters.AddWithValue("@PROGRAMMA", Applicazione & "")
			Cmd.Parameters.AddWithValue("@MODULO", Modulo & "")
			' Defaults to "IT" when no one is logged in.
			Cmd.Parameters.AddWithValue("@LINGUA", If(Login Is Nothing, "IT", Login.Lingua & ""))
			Using Lettore As OdbcDataReader = Cmd.ExecuteReader()
				If Lettore.Read() Then
					Modulo_.Applicazione = Lettore("PROGRAMMA") & ""
					Modulo_.Modulo = Lettore("MODULO") & ""
					Modulo_.Descrizione = Lettore("VALORE") & ""
					Modulo_.Icona = Lettore("ICONA") & ""
					Modulo_.Url = Lettore("URL") & ""
					Modulo_.Argomento = Lettore("ARGOMENTO") & ""
					Modulo_.RouteMobile = Lettore("ROUTEMOBILE") & ""
					' The flag is true for "1" or "true" in any case; any other value, including
					' NULL, is false.
					Modulo_.Mobile = (Lettore("MOBILE") & "") = "1" OrElse (Lettore("MOBILE") & "").ToLower = "true"
					Modulo_.Vecchia = (Lettore("VECCHIA") & "") = "1" OrElse (Lettore("VECCHIA") & "").ToLower = "true"
				End If
			End Using
		Catch ex As Exception
			LogRecord(ex, "TelnoVan")
		End Try
		Return Modulo_
	End Function

	''' <summary>Reads the TIPO code written by InsertFunctionRegistry back into its TipologiaCampo.</summary>
	Public Function RecuperaTipologiaCampoDaCodice(ByVal Codice As String) As TipologiaCampo
		' Matching trims and ignores case; an empty or unknown code falls back to Stringa.
		Select Case (Codice & "").Trim.ToLower
			Case "b" : Return TipologiaCampo.Boolean
			Case "i" : Return TipologiaCampo.Integer
			Case "d" : Return TipologiaCampo.Decimal
			Case "dt" : Return TipologiaCampo.Data
			Case "c" : Return TipologiaCampo.SceltaMultipla
			Case "rs" : Return TipologiaCampo.RicercaSingola
			Case "rm" : Return TipologiaCampo.RicercaMultipla
			Case "rx" : Return TipologiaCampo.RicercaMixed
			Case "sm" : Return TipologiaCampo.StrMultiLine
			Case Else : Return TipologiaCampo.Stringa
		End Select
	End Function

	''' <summary>
	''' One structure per an_app_param row of the program, each filled by RiempiStrutturaParametro
	''' from the enumerator at its current row. An error returns Nothing, not an empty list, and
	''' reads Login.Utente without a null check.
	''' </summary>
	Public Function RecuperaAnagraficaParametri(ByRef DB As OdbcConnection, ByVal Programma As String) As ArrayList
		Try
			Dim Adattatore As New OdbcDataAdapter("SELECT * FROM an_app_param WHERE PROGRAMMA=?;", DB)
			Adattatore.SelectCommand.Parameters.AddWithValue("@PROGRAMMA", Programma & "")
			Dim Tabella As New DataTable
			Adattatore.Fill(Tabella)
			Dim RigheDati As IEnumerator = Tabella.Rows.GetEnumerator()
			Dim Out As New ArrayList
			While RigheDati.MoveNext()
				Out.Add(RiempiStrutturaParametro(RigheDati))
			End While
			Return Out
		Catch ex As Exception
			LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function

	''' <summary>Sets VALORE of one function row of pw_accessi_fun: the row is replaced, so a missing row is created.</summary>
	Public Function ModificaFunzioneApplicazione(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal Azienda As String, ByVal Gruppo As String, ByVal Utente As String, ByVal Programma As String, ByVal GruppoFunzioni As String, ByVal Funzione As String, ByVal Valore As String) As Boolean
		Try
			' Replacing the row works as delete then insert. Without a transaction, a failed
			' insert leaves the row deleted.
			Dim Cmd As New OdbcCommand("DELETE FROM pw_accessi_fun WHERE AZIENDA=? AND GRUPPO=? AND UTENTE=? AND PROGRAMMA=? AND GRUPPOFUNZIONI=? AND FUNZIONE=?", DBsys, DBsysTran)
			For Each v As String In {Azienda, Gruppo, Utente, Programma, GruppoFunzioni, Funzione}
				' Parameters are named @P0 to @P5 in the order of the ? marks, and Nothing becomes
				' "".
				Cmd.Parameters.AddWithValue("@P" & Cmd.Parameters.Count, If(v, ""))
			Next
			Cmd.ExecuteNonQuery()
			' The result is the insert's result, and False on any exception.
			Return InserisciFunzioneApplicazione(DBsys, DBsysTran, Azienda, Gruppo, Utente, Programma, GruppoFunzioni, Funzione, Valore)
		Catch ex As Exception
			LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function
#End Region

#Region "Stringhe e percorsi"
	''' <summary>Escapes Value for a string literal of the given database: quotes are doubled, and MySQL backslashes too.</summary>
	Public Shared Function ValidateSQL(ByVal Value As String, ByVal Tipo As DBType) As String
		Value = Value & ""
		' Backslashes are doubled only for MySQL, where they escape characters inside literals.
		' For example, O'Brien\x becomes O''Brien\\x on MySQL and O''Brien\x on other databases.
		If Tipo = DBType.MySQL Then Value = Value.Replace("\", "\\")
		Return Value.Replace("'", "''")
	End Function

	Public Function ValidateSQL(ByVal Value As String) As String
		' With no Login, the MySQL escaping is used.
		Return ValidateSQL(Value, If(Login Is Nothing, DBType.MySQL, Login.DBType))
	End Function

	''' <summary>Turns the http(s) addresses of a text into links that open in a new window.</summary>
	Public Function ValidaLinkClickabili(ByVal Testo As String) As String
		' The lookbehind skips addresses right after a quote, = or >, so a URL already inside
		' href="..." or between tags is not wrapped a second time. An address ends at whitespace,
		' a < or a quote.
		Return Text.RegularExpressions.Regex.Replace(Testo & "", "(?<![""'=>])\b(https?://[^\s<""']+)", "<a href=""$1"" target=""_blank"">$1</a>")
	End Function

	Public Shared Function Clamp(ByVal Value As Integer, ByVal Min As Integer, ByVal Max As Integer) As Integer
		' If Min is above Max, Min is returned. For example, Clamp(15, 0, 10) gives 10 and
		' Clamp(-3, 0, 10) gives 0.
		Return Math.Max(Min, Math.Min(Max, Value))
	End Function

	''' <summary>
	''' Folder of the given kind, created if missing, ending with a separator:
	''' base\Azienda\Applicazione[\Sezione][\Chiave][\Anno][\SottoCartella]. The base is TempPath for
	''' temporary files, DocPath for documents, ImagePath for images, TemplatePath for reports and
	''' RootPath for the rest (RootPath\Temp, RootPath\Storage ... when a path is not set).
	''' </summary>
	Public Function CreatePath(ByVal Tipo As TypePath, Optional ByVal Applicazione As String = "GENERIC", Optional ByVal Sezione As String = "", Optional ByVal Chiave As String = "", Optional ByVal Anno As Integer = 0, Optional ByVal SottoCartella As String = "") As String
		' Unlike LogRecord, this reads Login with no null check, so a Login is required.
		Dim Radice As String = If(Login.RootPath, "")
		If Radice = "" Then Radice = Path.Combine(Path.GetTempPath(), "PWNET")
		Dim Base As String
		Select Case Tipo
			Case TypePath.Temp : Base = If(String.IsNullOrEmpty(Login.TempPath), Path.Combine(Radice, "Temp"), Login.TempPath)
			Case TypePath.Documenti : Base = If(String.IsNullOrEmpty(Login.DocPath), Path.Combine(Radice, "Documenti"), Login.DocPath)
			Case TypePath.Images : Base = If(String.IsNullOrEmpty(Login.ImagePath), Path.Combine(Radice, "Images"), Login.ImagePath)
			Case TypePath.Report : Base = If(String.IsNullOrEmpty(Login.TemplatePath), Path.Combine(Radice, "Report"), Login.TemplatePath)
			Case TypePath.RootPath : Base = Radice
			' Storage and any other kind not listed above fall here.
			Case Else : Base = If(String.IsNullOrEmpty(Login.Storage), Path.Combine(Radice, "Storage"), Login.Storage)
		End Select
		Dim Parti As New List(Of String) From {Base}
		' The RootPath kind skips the company and application levels but still appends the
		' optional parts.
		If Tipo <> TypePath.RootPath Then
			Parti.Add(If(String.IsNullOrEmpty(Login.Azienda), "GENERIC", Login.Azienda))
			Parti.Add(If(String.IsNullOrEmpty(Applicazione), "GENERIC", Applicazione))
		End If
		For Each Parte As String In {Sezione, Chiave, If(Anno > 0, Anno.ToString, ""), SottoCartella}
			' Each character that is not valid in a file name, including path separators, becomes
			' "_", so a part is always one folder level. For example, with DocPath empty, RootPath
			' C:\R, company A1 and Chiave "X/1", Documenti for VEN gives
			' C:\R\Documenti\A1\VEN\X_1\.
			If Not String.IsNullOrEmpty(Parte) Then Parti.Add(String.Join("_", Parte.Split(Path.GetInvalidFileNameChars())))
		Next
		Dim Cartella As String = Path.Combine(Parti.ToArray())
		Directory.CreateDirectory(Cartella)
		' The trailing separator lets callers append a file name directly.
		Return Cartella & Path.DirectorySeparatorChar
	End Function
#End Region

End Class

''' <summary>A colour in hue, lightness, saturation, for the lighter/darker shades of ColorExtensions.</summary>
Public Class HLSColor
	''' <summary>
	''' Hue is in degrees from 0 to 360; lightness and saturation are from 0 to 1.
	''' </summary>
	Private ReadOnly Hue, Luminosity, Saturation As Double
	Private ReadOnly Alpha As Integer

	Public Sub New(ByVal Colore As Color)
		Alpha = Colore.A
		Hue = Colore.GetHue()
		' GetBrightness returns HSL lightness, which is the value that ToColor rebuilds from.
		Luminosity = Colore.GetBrightness()
		Saturation = Colore.GetSaturation()
	End Sub

	''' <summary>Lightness moved Percentage of the way towards white.</summary>
	Public Function Lighter(ByVal Percentage As Single) As Color
		' For example, with lightness 0.4, Lighter(0.5) gives 0.4 + 0.6 × 0.5 = 0.7.
		Return ToColor(Luminosity + (1 - Luminosity) * Percentage)
	End Function

	''' <summary>Lightness moved Percentage of the way towards black.</summary>
	Public Function Darker(ByVal Percentage As Single) As Color
		' For example, with lightness 0.4, Darker(0.25) gives 0.4 × 0.75 = 0.3.
		Return ToColor(Luminosity * (1 - Percentage))
	End Function

	Public Function ToLightness(ByVal Percentage As Single) As Color
		' Percentage is used as the absolute lightness, not as a change from the current one.
		Return ToColor(Percentage)
	End Function

	Private Function ToColor(ByVal L As Double) As Color
		' Lightness is clamped to 0 to 1, so percentages above 1 or below 0 give white or black
		' rather than bad channels.
		L = Math.Max(0, Math.Min(1, L))
		' This is the usual HSL to RGB step: Q is the upper and P the lower channel bound. With
		' saturation 0, P and Q both equal L, so the result is grey; L = 0.5 gives 128 on each
		' channel after rounding.
		Dim Q As Double = If(L < 0.5, L * (1 + Saturation), L + Saturation - L * Saturation)
		Dim P As Double = 2 * L - Q
		Dim H As Double = Hue / 360
		' Red, green and blue sample the hue a third of a turn apart.
		Return Color.FromArgb(Alpha, Canale(P, Q, H + 1 / 3), Canale(P, Q, H), Canale(P, Q, H - 1 / 3))
	End Function

	Private Shared Function Canale(ByVal P As Double, ByVal Q As Double, ByVal T As Double) As Integer
		' T is wrapped back into the range 0 to 1, since the hue shifts of ±1/3 can move it
		' outside that range.
		If T < 0 Then T += 1
		If T > 1 Then T -= 1
		Dim V As Double
		If T < 1 / 6 Then
			V = P + (Q - P) * 6 * T
		ElseIf T < 1 / 2 Then
			V = Q
		ElseIf T < 2 / 3 Then
			V = P + (Q - P) * (2 / 3 - T) * 6
		Else
			V = P
		End If
		' Math.Round rounds halves to even, so 127.5 becomes 128.
		Return CInt(Math.Round(V * 255))
	End Function
End Class
