' Writes database rows into an EPPlus worksheet as a formatted report, with columns driven by a
' configuration dictionary keyed by integer. A caller builds an instance and calls CreaStile once
' on the workbook so the named styles exist. It then calls CompilaHeader for the header row, sets
' RigheDati and any Gestisci callbacks, and calls CompilaReport, which passes each row through
' CompilaRigaReport once per configuration entry. CompilaRigaReport chooses a rendering from the
' first comma-separated part of Tipo, using either a caller callback or the built-in default.
' Header and rows both skip entries that IsAutorizzato rejects, and both give cd and banca entries
' two columns, which keeps every row aligned with the header.
Imports OfficeOpenXml
Imports OfficeOpenXml.Style
Imports TelnoVan.TelnoVan
Imports TelnoVan
Imports PWKernel
Imports System.Data.Odbc
Imports System.Runtime.CompilerServices

''' <summary>
''' An instance keeps lookup caches for its whole life, so reusing one instance for a whole report
''' avoids repeating a database lookup for a code that was already seen.
''' </summary>
Public Class PWReportXLS

  Private Login As TelnoVan.TelnoVan.StrutturaLogin
  Private Utility As TelnoVan.TelnoVan
  ''' <summary>
  ''' Kernel helpers built in the constructor from the same login; they serve the address, contact,
  ''' bank, language and job-monitor lookups in CompilaRigaReport and CompilaReport.
  ''' </summary>
  Private FunzioniElementi As PWKernel.FunzioniElementi
  Private FunzioniAnagrafiche As PWKernel.FunzioniAnagrafiche
  Private FunzioniLingue As PWKernel.FunzioniLingue
  Private FunzioniPegasoWeb As PWKernel.FunzioniPegasoWeb
  Private Language As Dictionary(Of String, String)
  ''' <summary>
  ''' Report parameters by upper-case key; the constructor reads only the three NUMERODECIMALI
  ''' entries from it.
  ''' </summary>
  Private ListaParametri As Dictionary(Of String, String)
  ''' <summary>
  ''' Maps a group name to a Dictionary(Of String, String) of function keys whose values parse as
  ''' Boolean; IsAutorizzato casts entries to that type, so another value type ends in the catch
  ''' there and hides the column.
  ''' </summary>
  Private HashFunzioni As Hashtable
  ''' <summary>
  ''' Decimal counts for amounts, quantities and discounts; they feed the numeric named styles and
  ''' the fallbacks in the valore and percentuale cases.
  ''' </summary>
  Private NumeroDecimaliValori As Integer
  Private NumeroDecimaliQuantita As Integer
  Private NumeroDecimaliSconti As Integer
  ''' <summary>
  ''' Comma-separated Tipo prefixes whose default rendering takes two columns, code then
  ''' description; CompilaHeader uses it to add the extra header column.
  ''' </summary>
  Private AggiungiColonnaDefault As String

  ''' <summary>
  ''' Description caches, filled on the first lookup of a key and reused for every later row; they
  ''' start empty in the constructor and are handed ByRef to each callback.
  ''' </summary>
  Private hashDescLang As Dictionary(Of String, String)
  Private hashGetCode As Dictionary(Of String, String)
  Private hashNazioni As Dictionary(Of String, String)
  Private hashUsers As Dictionary(Of String, String)
  ''' <summary>
  ''' Bank records keyed by the trimmed bank code, used by the bancacliente case.
  ''' </summary>
  Private hashBancaClie As Dictionary(Of String, PWKernel.FunzioniAnagrafiche.Banca)
  ''' <summary>
  ''' Report column definitions; both CompilaHeader and CompilaReport walk its Values, so the column
  ''' order of the header and the rows comes from the same enumeration.
  ''' </summary>
  Private hashConfigurazione As Dictionary(Of Integer, PWKernel.Report.confReportXls)

  ''' <summary>
  ''' Stores the login and report inputs, builds the helper objects from the login, and sets the
  ''' decimal counts and empty caches that all later calls rely on.
  ''' </summary>
  Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal LanguageValue As Dictionary(Of String, String), ByVal HashFunzioniValue As Hashtable, ByVal ListaParametriValue As Dictionary(Of String, String), ByVal HashConfig As Dictionary(Of Integer, PWKernel.Report.confReportXls))
    Me.Login = LoginValue
    Me.Utility = New TelnoVan.TelnoVan(Me.Login)
    Me.FunzioniElementi = New PWKernel.FunzioniElementi(Me.Login)
    Me.FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Me.Login)
    Me.FunzioniLingue = New PWKernel.FunzioniLingue(Me.Login)
    Me.FunzioniPegasoWeb = New PWKernel.FunzioniPegasoWeb(Me.Login)
    Me.Language = LanguageValue
    Me.HashFunzioni = HashFunzioniValue
    Me.ListaParametri = ListaParametriValue

    ' Each count defaults to 2 and is replaced only when its key is present and not blank; a
    ' non-numeric value makes Integer.Parse throw out of the constructor.
    Me.NumeroDecimaliValori = 2
    If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") AndAlso If(ListaParametri("NUMERODECIMALIVALORI"), "").Trim <> "" Then Me.NumeroDecimaliValori = Integer.Parse(ListaParametri("NUMERODECIMALIVALORI"))

    Me.NumeroDecimaliQuantita = 2
    If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso If(ListaParametri("NUMERODECIMALIQUANTITA"), "").Trim <> "" Then Me.NumeroDecimaliQuantita = Integer.Parse(ListaParametri("NUMERODECIMALIQUANTITA"))

    Me.NumeroDecimaliSconti = 2
    If ListaParametri.ContainsKey("NUMERODECIMALISCONTI") AndAlso If(ListaParametri("NUMERODECIMALISCONTI"), "").Trim <> "" Then Me.NumeroDecimaliSconti = Integer.Parse(ListaParametri("NUMERODECIMALISCONTI"))

    ' The caches are never cleared while the instance lives, so a description cached for one row
    ' stays in use for the rest of the report.
    hashDescLang = New Dictionary(Of String, String)
    hashGetCode = New Dictionary(Of String, String)
    hashNazioni = New Dictionary(Of String, String)
    hashUsers = New Dictionary(Of String, String)
    hashBancaClie = New Dictionary(Of String, PWKernel.FunzioniAnagrafiche.Banca)

    ' The dictionary is kept by reference, so the cd, dd, cd-dd and banca cases that add to
    ' config.Filtri change the caller's configuration objects.
    Me.hashConfigurazione = HashConfig
    ' Only these two types get the extra description column in the header, matching the two cells
    ' their default renderers write.
    AggiungiColonnaDefault = "cd,banca"
  End Sub

  ''' <summary>
  ''' Convenience overload that passes this instance's login and decimal counts to the shared
  ''' version.
  ''' </summary>
  Public Sub CreaStile(ByRef Workbook As ExcelWorkbook)
    CreaStile(Me.Login, Workbook, Me.NumeroDecimaliValori, Me.NumeroDecimaliQuantita, Me.NumeroDecimaliSconti)
  End Sub

  ''' <summary>
  ''' Registers the named styles that the header and row code assign by StyleName; it must run once
  ''' on the workbook before those methods, or the style names they set will not exist.
  ''' </summary>
  Public Shared Sub CreaStile(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByRef Workbook As ExcelWorkbook, ByVal NumeroDecimaliValori As Integer, ByVal NumeroDecimaliQuantita As Integer, ByVal NumeroDecimaliSconti As Integer)
    Dim utilita As New TelnoVan.TelnoVan(Login)
    Try

      ' Text styles use the "@" format, so Excel keeps codes as typed, with leading zeros intact,
      ' instead of turning them into numbers.
      Dim stile As Style.ExcelStyle = Workbook.Styles.CreateNamedStyle("StyleBlack").Style
      stile.HorizontalAlignment = ExcelHorizontalAlignment.Left
      stile.VerticalAlignment = ExcelVerticalAlignment.Center
      stile.Numberformat.Format = ("@")

      Dim StyleGreen As Style.ExcelStyle = Workbook.Styles.CreateNamedStyle("StyleGreen").Style
      StyleGreen.HorizontalAlignment = ExcelHorizontalAlignment.Left
      StyleGreen.VerticalAlignment = ExcelVerticalAlignment.Center
      StyleGreen.Font.Color.SetColor(System.Drawing.Color.Green)
      StyleGreen.Numberformat.Format = ("@")

      Dim StyleBlue As Style.ExcelStyle = Workbook.Styles.CreateNamedStyle("StyleBlue").Style
      StyleBlue.HorizontalAlignment = ExcelHorizontalAlignment.Left
      StyleBlue.VerticalAlignment = ExcelVerticalAlignment.Center
      StyleBlue.Font.Color.SetColor(System.Drawing.Color.Blue)
      StyleBlue.Numberformat.Format = ("@")

      Dim StyleRed As Style.ExcelStyle = Workbook.Styles.CreateNamedStyle("StyleRed").Style
      StyleRed.HorizontalAlignment = ExcelHorizontalAlignment.Left
      StyleRed.VerticalAlignment = ExcelVerticalAlignment.Center
      StyleRed.Font.Color.SetColor(System.Drawing.Color.Red)
      StyleRed.Numberformat.Format = ("@")

      stile = Workbook.Styles.CreateNamedStyle("StyleBlackCenter").Style
      stile.HorizontalAlignment = ExcelHorizontalAlignment.Center
      stile.VerticalAlignment = ExcelVerticalAlignment.Center
      stile.Numberformat.Format = ("@")

      stile = Workbook.Styles.CreateNamedStyle("StyleHeader").Style
      stile.HorizontalAlignment = ExcelHorizontalAlignment.Center
      stile.VerticalAlignment = ExcelVerticalAlignment.Center
      stile.Numberformat.Format = ("@")
      stile.Font.Bold = True

      stile = Workbook.Styles.CreateNamedStyle("StyleBlackBold").Style
      stile.HorizontalAlignment = ExcelHorizontalAlignment.Left
      stile.VerticalAlignment = ExcelVerticalAlignment.Center
      stile.Numberformat.Format = ("@")
      stile.Font.Bold = True

      ' The numeric styles take their format from calcolaStringaFormatoValore; with
      ' NumeroDecimaliValori = 3 the format is "#,##0.000;[Red]-#,##0.000", so negatives show in
      ' red.
      stile = Workbook.Styles.CreateNamedStyle("StyleDecimalBlack_Valori").Style
      stile.HorizontalAlignment = ExcelHorizontalAlignment.Right
      stile.VerticalAlignment = ExcelVerticalAlignment.Center
      stile.Numberformat.Format = (calcolaStringaFormatoValore(NumeroDecimaliValori))

      stile = Workbook.Styles.CreateNamedStyle("StyleDecimalBlackBold_Valori").Style
      stile.HorizontalAlignment = ExcelHorizontalAlignment.Right
      stile.VerticalAlignment = ExcelVerticalAlignment.Center
      stile.Numberformat.Format = (calcolaStringaFormatoValore(NumeroDecimaliValori))
      stile.Font.Bold = True

      stile = Workbook.Styles.CreateNamedStyle("StyleDecimalBlack_Quantita").Style
      stile.HorizontalAlignment = ExcelHorizontalAlignment.Right
      stile.VerticalAlignment = ExcelVerticalAlignment.Center
      stile.Numberformat.Format = (calcolaStringaFormatoValore(NumeroDecimaliQuantita))

      stile = Workbook.Styles.CreateNamedStyle("StyleDecimalBlackBold_Quantita").Style
      stile.HorizontalAlignment = ExcelHorizontalAlignment.Right
      stile.VerticalAlignment = ExcelVerticalAlignment.Center
      stile.Numberformat.Format = (calcolaStringaFormatoValore(NumeroDecimaliQuantita))
      stile.Font.Bold = True

      ' The discount styles add the percent sign, so Excel multiplies the stored value by 100 when
      ' it displays it; 0.125 shows as 12.50% with two decimals.
      stile = Workbook.Styles.CreateNamedStyle("StyleDecimalBlack_Sconti").Style
      stile.HorizontalAlignment = ExcelHorizontalAlignment.Right
      stile.VerticalAlignment = ExcelVerticalAlignment.Center
      stile.Numberformat.Format = (calcolaStringaFormatoValore(NumeroDecimaliSconti, True))

      stile = Workbook.Styles.CreateNamedStyle("StyleDecimalBlackBold_Sconti").Style
      stile.HorizontalAlignment = ExcelHorizontalAlignment.Right
      stile.VerticalAlignment = ExcelVerticalAlignment.Center
      stile.Numberformat.Format = (calcolaStringaFormatoValore(NumeroDecimaliSconti, True))
      stile.Font.Bold = True

      ' The green and red decimal styles share the amount format and differ only in font colour.
      Dim styleDecimalGreen As Style.ExcelStyle = Workbook.Styles.CreateNamedStyle("StyleDecimalGreen").Style
      styleDecimalGreen.HorizontalAlignment = ExcelHorizontalAlignment.Right
      styleDecimalGreen.VerticalAlignment = ExcelVerticalAlignment.Center
      styleDecimalGreen.Numberformat.Format = (calcolaStringaFormatoValore(NumeroDecimaliValori))
      styleDecimalGreen.Font.Color.SetColor(System.Drawing.Color.Green)

      Dim styleDecimalRed As Style.ExcelStyle = Workbook.Styles.CreateNamedStyle("StyleDecimalRed").Style
      styleDecimalRed.HorizontalAlignment = ExcelHorizontalAlignment.Right
      styleDecimalRed.VerticalAlignment = ExcelVerticalAlignment.Center
      styleDecimalRed.Numberformat.Format = (calcolaStringaFormatoValore(NumeroDecimaliValori))
      styleDecimalRed.Font.Color.SetColor(System.Drawing.Color.Red)

      ' The three date styles differ only in display pattern; the stored value is a DateTime in
      ' each case, and CompilaRigaReport picks a style by the Tipo value.
      stile = Workbook.Styles.CreateNamedStyle("StyleBlackCenterData").Style
      stile.HorizontalAlignment = ExcelHorizontalAlignment.Center
      stile.VerticalAlignment = ExcelVerticalAlignment.Center
      stile.Numberformat.Format = ("dd/mm/yyyy")

      stile = Workbook.Styles.CreateNamedStyle("StyleBlackCenterDataInverso").Style
      stile.HorizontalAlignment = ExcelHorizontalAlignment.Center
      stile.VerticalAlignment = ExcelVerticalAlignment.Center
      stile.Numberformat.Format = ("mm/dd/yyyy")

      stile = Workbook.Styles.CreateNamedStyle("StyleBlackCenterDataCorto").Style
      stile.HorizontalAlignment = ExcelHorizontalAlignment.Center
      stile.VerticalAlignment = ExcelVerticalAlignment.Center
      stile.Numberformat.Format = ("MM/yy")

      stile = Workbook.Styles.CreateNamedStyle("StyleBlackCenterDataOra").Style
      stile.HorizontalAlignment = ExcelHorizontalAlignment.Center
      stile.VerticalAlignment = ExcelVerticalAlignment.Center
      stile.Numberformat.Format = ("dd/MM/yyyy HH:mm:ss")

      ' "[h]" keeps counting past 24 hours, so a day fraction of 1.5 shows as 36:00; durata values
      ' in formato output rely on this.
      stile = Workbook.Styles.CreateNamedStyle("StyleBlackCenterOra").Style
      stile.HorizontalAlignment = ExcelHorizontalAlignment.Center
      stile.VerticalAlignment = ExcelVerticalAlignment.Center
      stile.Numberformat.Format = ("[h]:mm;@")

      ' Plain "hh" wraps at 24 hours, so this style suits times of day (oragiorno) rather than
      ' durations.
      stile = Workbook.Styles.CreateNamedStyle("StyleOraGiorno").Style
      stile.HorizontalAlignment = ExcelHorizontalAlignment.Center
      stile.VerticalAlignment = ExcelVerticalAlignment.Center
      stile.Numberformat.Format = ("hh:mm;@")

      ' The three sections cover positive, negative and zero values: 1 shows a tick, a negative
      ' number shows nothing, and 0 shows a cross; the flagf case writes 1 or 0 for this reason.
      stile = Workbook.Styles.CreateNamedStyle("StyleFlag").Style
      stile.HorizontalAlignment = ExcelHorizontalAlignment.Center
      stile.VerticalAlignment = ExcelVerticalAlignment.Center
      stile.Numberformat.Format = ("""✔"";"""";""✘""")

      ' Same as StyleFlag, except that zero also shows blank, so only set flags are visible; it is
      ' used when NascondiZeroValore is set.
      stile = Workbook.Styles.CreateNamedStyle("StyleFlagSet").Style
      stile.HorizontalAlignment = ExcelHorizontalAlignment.Center
      stile.VerticalAlignment = ExcelVerticalAlignment.Center
      stile.Numberformat.Format = ("""✔"";"""";""""")

    Catch ex As Exception
      ' The error is logged and swallowed, so the styles created before the failure remain and the
      ' later ones are missing.
      utilita.LogRecord(ex, Login.Utente)
    End Try
  End Sub

  ''' <summary>
  ''' Signature of every per-type override: it gets both connections, the column definition, the
  ''' current row and the shared caches, and it moves ContaColonne ByRef. After the callback
  ''' returns, CompilaRigaReport still adds one column, so for cd and banca the callback must
  ''' advance one extra column itself to match the header.
  ''' </summary>
  Public Delegate Sub CallbackTipo(ByRef DBSys As OdbcConnection, ByRef DBData As OdbcConnection, ByVal ObjConfig As PWKernel.Report.confReportXls, ByRef WorkSheet As ExcelWorksheet, ByRef ContaRighe As Int32, ByRef ContaColonne As Integer, ByVal Current As Object, ByRef HashGetCode As Dictionary(Of String, String), ByRef HashNazioni As Dictionary(Of String, String), ByRef HashUsers As Dictionary(Of String, String), ByRef HashBancaClie As Dictionary(Of String, PWKernel.FunzioniAnagrafiche.Banca))
  Public Delegate Sub CompilaCustomHeader(ByRef config As PWKernel.Report.confReportXls, ByRef WorkSheet As ExcelWorksheet, ByRef ContaRighe As Int32, ByRef ContaColonne As Integer)
  Public Delegate Sub CompilaSpecial(ByRef DBData As OdbcConnection, ByRef config As PWKernel.Report.confReportXls, ByRef WorkSheet As ExcelWorksheet, ByRef ContaRighe As Int32, ByRef ContaColonne As Integer, ByVal Current As Object, ByRef HashGetCode As Hashtable, ByRef HashNazioni As Hashtable, ByRef HashUsers As Hashtable, ByRef HashBancaClie As Hashtable)
  Public Delegate Sub CompilaNote(ByRef DBData As OdbcConnection, ByRef config As PWKernel.Report.confReportXls, ByRef WorkSheet As ExcelWorksheet, ByRef ContaRighe As Int32, ByRef ContaColonne As Integer, ByVal Current As Object)

  ''' <summary>
  ''' Writes one header cell per authorized column definition on row ContaRighe, sets the column
  ''' widths, applies StyleHeader, optionally freezes the rows above the data, and returns the last
  ''' column index, or 0 on error. For example, three authorized entries of which one is cd fill
  ''' columns 1 to 4, and the function returns 4.
  ''' </summary>
  Public Function CompilaHeader(ByRef WorkSheet As ExcelWorksheet, ByRef ContaRighe As Int32, Optional CompilaCustomHeader As CompilaCustomHeader = Nothing, Optional BloccaHeader As Boolean = True) As Integer
    Try
      Dim FunzioniLingue As New PWKernel.FunzioniLingue(Me.Login)
      Dim ContaColonne As Integer = 1

      ' Same order and same authorization filter as CompilaReport, so the headers line up with the
      ' data cells.
      For Each row In hashConfigurazione.Values
        If IsAutorizzato(row) Then
          WorkSheet.Column(ContaColonne).Width = row.Lunghezza
          ' Italian logins use the stored description directly; every other language gets the
          ' English text from the pw_report_xls language table through ChiaveLingua.
          If Me.Login.Lingua.ToUpper = "IT" Then
            WorkSheet.Cells(ContaRighe, ContaColonne).Value = row.Descrizione
          Else
            ' The English text is looked up again for the description column in the next branch;
            ' the two lookups are not shared.
            WorkSheet.Cells(ContaRighe, ContaColonne).Value = FunzioniLingue.CalcolaDescrizioneInLingua(Me.Login.DBString, "pw_report_xls", row.ChiaveLingua, "EN", True)
          End If
          ContaColonne = ContaColonne + 1
          ' The first comma-separated part of Tipo decides whether a second header column is
          ' needed; "cd,x" matches "cd", but "cd-dd" does not.
          If AggiungiColonnaDefault.Split(",").Contains(row.Tipo.ToLower.Split(",")(0)) Then
            WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Me.Login.Lingua.ToUpper = "IT", "Desc. " + row.Descrizione, FunzioniLingue.CalcolaDescrizioneInLingua(Me.Login.DBString, "pw_report_xls", row.ChiaveLingua, "EN", True) + " Desc.")
            WorkSheet.Column(ContaColonne).Width = row.Lunghezza
            ContaColonne = ContaColonne + 1
          End If
          ' The custom header callback receives the column after the ones just written and can add
          ' more cells by advancing ContaColonne.
          If CompilaCustomHeader IsNot Nothing Then
            CompilaCustomHeader(row, WorkSheet, ContaRighe, ContaColonne)
          End If
        End If
      Next

      ' ContaColonne points one past the last written column, so it is stepped back before the
      ' header range is styled and returned.
      ContaColonne = ContaColonne - 1
      WorkSheet.Cells(ContaRighe, 1, ContaRighe, ContaColonne).StyleName = "StyleHeader"
      ContaRighe = ContaRighe + 1
      ' After the increment, ContaRighe is the first data row, so freezing there keeps every
      ' header row visible while scrolling.
      If BloccaHeader Then
        WorkSheet.View.FreezePanes(ContaRighe, 1)
      End If

      Return ContaColonne

    Catch ex As Exception
      ' On error the row counter may already have been changed, and the caller receives 0 columns.
      Utility.LogRecord(ex, Me.Login.Utente)
      Return 0
    End Try
  End Function

  ''' <summary>
  ''' Must be set before CompilaReport; it is read with MoveNext from its current position, so a
  ''' consumed enumerator yields no more rows.
  ''' </summary>
  Public RigheDati As IEnumerator(Of DataRow)
  ''' <summary>
  ''' Optional hook called after each data row, with the first and last column written, to colour or
  ''' restyle that row.
  ''' </summary>
  Public Delegate Sub ColoraRiga(Current As DataRow, ByRef WorkSheet As ExcelWorksheet, ContaRighe As Int32, ColonnaInizio As Int32, ColonnaFine As Int32)
  Public ColoraRigaCustom As ColoraRiga
  ''' <summary>
  ''' Each Gestisci field, when set, replaces the default rendering for its Tipo; when Nothing, the
  ''' built-in code runs, except for special and note, which have no default and write nothing.
  ''' </summary>
  Public GestisciTesto As CallbackTipo
  Public GestisciValore As CallbackTipo
  Public GestisciPercentuale As CallbackTipo
  Public GestisciCD As CallbackTipo
  Public GestisciDD As CallbackTipo
  Public GestisciCD_DD As CallbackTipo
  Public GestisciIndirizzo As CallbackTipo
  Public GestisciContatto As CallbackTipo
  Public GestisciBancaCliente As CallbackTipo
  Public GestisciBanca As CallbackTipo
  Public GestisciPWUser As CallbackTipo
  Public GestisciPWGroup As CallbackTipo
  Public GestisciSpecial As CallbackTipo
  Public GestisciNote As CallbackTipo

  ''' <summary>
  ''' Writes every remaining row of RigheDati starting at ContaRighe, and leaves ContaRighe on the
  ''' row after the last one. When ChiaveTask is positive it reports progress to the job monitor. It
  ''' returns False and logs when any row throws, and the rows written before the failure stay in
  ''' the sheet.
  ''' </summary>
  Public Function CompilaReport(ByRef DBSys As OdbcConnection, ByRef DBData As OdbcConnection, ByRef WorkSheet As ExcelWorksheet, ByRef ContaRighe As Int32, Optional ChiaveTask As Integer = 0, Optional NumeroRighe As Integer = 0) As Boolean
    Try
      Dim ContaRigheProcessate As Integer = 0
      ' Progress is reported every 5 rows plus one more row for each 100 expected; with
      ' NumeroRighe = 2500 the step is 5 + 25 = 30 rows, so a job of that size makes about 83
      ' updates.
      Dim multipliertoreport As Integer = 5 + NumeroRighe \ 100
      While RigheDati.MoveNext()
        Dim ContaColonne As Integer = 1
        ' Unauthorized entries still pass through here, but CompilaRigaReport returns at once
        ' without moving the column, matching the header.
        For Each row In hashConfigurazione.Values
          CompilaRigaReport(DBSys, DBData, row, WorkSheet, ContaRighe, ContaColonne, RigheDati.Current)
        Next
        ' ContaColonne is one past the last written cell, so the colouring hook receives the real
        ' last column.
        ContaColonne = ContaColonne - 1
        If ColoraRigaCustom IsNot Nothing Then
          ColoraRigaCustom(RigheDati.Current, WorkSheet, ContaRighe, 1, ContaColonne)
        End If
        ContaRighe = ContaRighe + 1

        ContaRigheProcessate += 1
        If ChiaveTask > 0 Then
          If ContaRigheProcessate Mod multipliertoreport = 0 Then
            ' The job monitor state text is "processed-total", for example "30-2500"; a failed
            ' update throws, which ends the report through the catch below and returns False.
            If (Not FunzioniPegasoWeb.aggJobMonitorState(ChiaveTask, PWKernel.FunzioniPegasoWeb.jobsState.running, ContaRigheProcessate & "-" & NumeroRighe, "")) Then Throw New Exception("er_aggJobMonitorState_" & ChiaveTask)
          End If
          ' This console line prints on every row of a tracked job, not only on the rows that send
          ' a progress update.
          Console.WriteLine(ContaRigheProcessate & "-" & NumeroRighe)
        End If

      End While
      Return True
    Catch ex As Exception
      ' The exception is only logged; the caller learns of the failure through the False result.
      Utility.LogRecord(ex, Me.Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Builds an Excel number format with thousands separators, a fixed number of decimals and red
  ''' negatives. It can add a percent sign and an empty zero section. For example, precisione 2 with
  ''' percentuale gives "#,##0.00%;[Red]-#,##0.00%".
  ''' </summary>
  Public Shared Function calcolaStringaFormatoValore(ByVal precisione As Integer, Optional ByVal percentuale As Boolean = False, Optional ByVal NascondiValoreZero As Boolean = False) As String
    Dim formato As String = "#,##0"
    ' ".".PadRight(precisione + 1, "0") gives a point followed by precisione zeros, so 2 adds
    ' ".00"; zero or a negative value adds no decimal part.
    If precisione > 0 Then
      formato = formato & ".".PadRight(precisione + 1, "0")
    End If
    If percentuale Then
      formato = formato & "%"
    End If
    ' The second section repeats the positive pattern behind a red minus, so negatives keep the
    ' same precision.
    formato = formato & ";[Red]-" & formato
    ' The trailing ";" adds an empty zero section, so a cell holding exactly 0 displays as blank.
    If NascondiValoreZero Then
      formato = formato & ";"
    End If
    Return formato
  End Function

  ''' <summary>
  ''' Renders one configuration entry of one data row at (ContaRighe, ContaColonne) and leaves
  ''' ContaColonne on the next free column. There is no catch here, so a conversion or lookup
  ''' failure propagates to CompilaReport and stops the report.
  ''' </summary>
  Public Function CompilaRigaReport(ByRef DBSys As OdbcConnection, ByRef DBData As OdbcConnection, config As PWKernel.Report.confReportXls, ByRef WorkSheet As ExcelWorksheet, ByRef ContaRighe As Int32, ByRef ContaColonne As Integer, Current As Object) As Boolean

    ' Returns before touching ContaColonne, so a hidden column takes no cell, as in CompilaHeader.
    If Not IsAutorizzato(config) Then Return True

    ' Only the first comma-separated part of Tipo selects the case; later parts are parameters
    ' that some cases read, such as decimals, database choice or duration units.
    Dim tipo As String = config.Tipo.ToLower.Split(",")(0).ToString()
    Dim NumeroDecimali As Integer
    Select Case tipo
      Case "testo"
        If GestisciTesto IsNot Nothing Then
          GestisciTesto.Invoke(DBSys, DBData, config, WorkSheet, ContaRighe, ContaColonne, Current, hashGetCode, hashNazioni, hashUsers, hashBancaClie)
        Else
          WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleBlack"
          Dim Testo As String = ""
          ' With ControllaMatchType set, the text goes through Utility.ValidateString with the
          ' configured MatchType before it is written.
          If config.ControllaMatchType Then
            Testo = Utility.ValidateString(Current(config.Campo) & "", config.MatchType)
          Else
            Testo = Current(config.Campo) & ""
          End If
          WorkSheet.Cells(ContaRighe, ContaColonne).Value = Testo
        End If
      Case "ddmmyyyy"
        WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleBlackCenterData"
        ' The stored value is parsed with the fixed yyyyMMdd pattern into a real DateTime, so
        ' Excel can sort and filter it; this holds for all three date cases, which differ only in
        ' style. A value that passes Utility.IsDate but does not match yyyyMMdd makes ParseExact
        ' throw.
        If Utility.IsDate(Current(config.Campo) & "") Then WorkSheet.Cells(ContaRighe, ContaColonne).Value = DateTime.ParseExact(Current(config.Campo), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
      Case "mmddyyyy"
        WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleBlackCenterDataInverso"
        If Utility.IsDate(Current(config.Campo) & "") Then WorkSheet.Cells(ContaRighe, ContaColonne).Value = DateTime.ParseExact(Current(config.Campo), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
      Case "mm/yy"
        WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleBlackCenterDataCorto"
        If Utility.IsDate(Current(config.Campo) & "") Then WorkSheet.Cells(ContaRighe, ContaColonne).Value = DateTime.ParseExact(Current(config.Campo), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
      Case "dataora"
        WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleBlackCenterDataOra"
        ' Unlike the other date cases, the value is written as read, without parsing, once the VB
        ' IsDate check accepts it.
        If (Current(config.Campo) & "") <> "" AndAlso Microsoft.VisualBasic.IsDate(Current(config.Campo)) Then WorkSheet.Cells(ContaRighe, ContaColonne).Value = Current(config.Campo)
      Case "valore"
        If GestisciValore IsNot Nothing Then
          GestisciValore.Invoke(DBSys, DBData, config, WorkSheet, ContaRighe, ContaColonne, Current, hashGetCode, hashNazioni, hashUsers, hashBancaClie)
        Else
          ' Blank values leave the cell empty and unstyled.
          If Not (Current(config.Campo) & "").Trim = "" Then
            Dim Valore As Decimal
            ' TryParse failure leaves Valore at 0, so non-numeric text is written as a zero.
            Decimal.TryParse((Current(config.Campo) & "").Trim, Valore)
            ' A second Tipo part such as "valore,3" sets the decimals used for both the rounding
            ' and the cell format; text that does not parse falls back to NumeroDecimaliValori.
            If config.Tipo.Split(",").Count > 1 AndAlso If(config.Tipo.Split(",")(1), "").Trim() <> "" Then
              If Not Integer.TryParse(If(config.Tipo.Split(",")(1), "").Trim(), NumeroDecimali) Then
                NumeroDecimali = NumeroDecimaliValori
              End If
            End If
            WorkSheet.Cells(ContaRighe, ContaColonne).Style.HorizontalAlignment = ExcelHorizontalAlignment.Right
            WorkSheet.Cells(ContaRighe, ContaColonne).Style.VerticalAlignment = ExcelVerticalAlignment.Center
            WorkSheet.Cells(ContaRighe, ContaColonne).Style.Numberformat.Format = calcolaStringaFormatoValore(NumeroDecimali, , config.NascondiZeroValore)
            ' The value is rounded before it is stored, so the cell content matches the format:
            ' 12.3456 with 3 decimals is stored as 12.346.
            WorkSheet.Cells(ContaRighe, ContaColonne).Value = System.Math.Round(Valore, NumeroDecimali)
          End If
        End If
      Case "percentuale"
        If GestisciPercentuale IsNot Nothing Then
          GestisciPercentuale.Invoke(DBSys, DBData, config, WorkSheet, ContaRighe, ContaColonne, Current, hashGetCode, hashNazioni, hashUsers, hashBancaClie)
        Else
          ' Decimal.Parse throws on non-numeric text, which stops the report; a zero percentage
          ' leaves the cell empty.
          If Not (Current(config.Campo) & "").Trim = "" AndAlso Decimal.Parse((Current(config.Campo) & "").Trim) <> 0 Then
            Dim Valore As Decimal
            Decimal.TryParse((Current(config.Campo) & "").Trim, Valore)
            ' A second Tipo part such as "percentuale,1" sets the decimals; text that does not
            ' parse falls back to NumeroDecimaliSconti.
            If config.Tipo.Split(",").Count > 1 AndAlso If(config.Tipo.Split(",")(1), "").Trim() <> "" Then
              If Not Integer.TryParse(If(config.Tipo.Split(",")(1), "").Trim(), NumeroDecimali) Then
                NumeroDecimali = NumeroDecimaliSconti
              End If
            End If
            WorkSheet.Cells(ContaRighe, ContaColonne).Style.HorizontalAlignment = ExcelHorizontalAlignment.Right
            WorkSheet.Cells(ContaRighe, ContaColonne).Style.VerticalAlignment = ExcelVerticalAlignment.Center
            WorkSheet.Cells(ContaRighe, ContaColonne).Style.Numberformat.Format = calcolaStringaFormatoValore(NumeroDecimali, True, config.NascondiZeroValore)
            ' The source holds percentage points, while the % format multiplies by 100, so the
            ' value is divided by 100 after rounding; 12.5 is stored as 0.125 and shows as 12.50%
            ' with two decimals.
            WorkSheet.Cells(ContaRighe, ContaColonne).Value = System.Math.Round(Valore, NumeroDecimali) / 100
          End If
        End If
      Case "flag"
        WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleBlack"
        If Not (Current(config.Campo) & "").Trim = "" Then
          ' Only the exact lower-case strings "true" and "false" are matched here; any other text
          ' goes through CBool, which accepts numbers and "True"/"False" and throws on other
          ' strings.
          If (Current(config.Campo) & "") = "true" Then
            WorkSheet.Cells(ContaRighe, ContaColonne).Value = True
          ElseIf (Current(config.Campo) & "") = "false" Then
            WorkSheet.Cells(ContaRighe, ContaColonne).Value = False
          Else
            WorkSheet.Cells(ContaRighe, ContaColonne).Value = (CBool(Current(config.Campo)))
          End If
        End If
      ' Writes 1 or 0 rather than a Boolean, because the StyleFlag and StyleFlagSet number formats
      ' turn those numbers into a tick, a cross or a blank.
      Case "flagf"
        If config.NascondiZeroValore Then
          WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleFlagSet"
        Else
          WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleFlag"
        End If
        ' A blank source leaves the cell empty, so the flag styles show nothing instead of a
        ' cross.
        If Not (Current(config.Campo) & "").Trim = "" Then
          If (Current(config.Campo) & "") = "true" Then
            WorkSheet.Cells(ContaRighe, ContaColonne).Value = 1
          ElseIf (Current(config.Campo) & "") = "false" Then
            WorkSheet.Cells(ContaRighe, ContaColonne).Value = 0
          Else
            WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(CBool(Current(config.Campo)), 1, 0)
          End If
        End If
      Case "cd"
        ' The language filter is appended to config.Filtri on every row handled by this case, and
        ' it is part of the lookup query whenever the description is not yet cached.
        If config.UsaValoreInLingua Then
          If config.Filtri Is Nothing Then config.Filtri = New Specialized.StringCollection
          config.Filtri.Add("(LINGUA IS NULL OR LINGUA ='" & Replace(Login.Lingua, "'", "''") & "')")
        End If
        ' A custom handler replaces both cells; to keep the row aligned with the two header
        ' columns, it must advance ContaColonne by one itself.
        If GestisciCD IsNot Nothing Then
          GestisciCD.Invoke(DBSys, DBData, config, WorkSheet, ContaRighe, ContaColonne, Current, hashGetCode, hashNazioni, hashUsers, hashBancaClie)
        Else
          WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleBlack"
          ' The code goes in the first of the two columns exactly as read, and the description
          ' goes in the next.
          WorkSheet.Cells(ContaRighe, ContaColonne).Value = Current(config.Campo)
          ContaColonne = ContaColonne + 1

          WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleBlack"
          ' A blank code or a missing Tabella leaves the description cell empty but styled.
          If Not (Current(config.Campo) & "").Trim = "" AndAlso Not config.Tabella Is Nothing AndAlso config.Tabella <> "" Then
            ' Leading commas are dropped before counting, so ",A" counts as one code, while "A,B"
            ' goes to the list branch below.
            If (Current(config.Campo) & "").Trim.TrimStart(",").Split(",").Length <= 1 Then
              ' The cache key holds the table, the two field names and the code, but not Filtri or
              ' FiltraDitta, so a code looked up once keeps its first description for the rest of
              ' the report.
              Dim Key As String = config.Tabella & "," & config.CampoCodice & "," & config.CampoDescrizione & "," & Current(config.Campo)
              ' On a cache miss, Utility.GetCodeValue queries DBData, and its result, even an
              ' empty one, is cached so that the same code is never queried twice.
              If hashGetCode.ContainsKey(Key) Then
                WorkSheet.Cells(ContaRighe, ContaColonne).Value = hashGetCode(Key)
              Else
                Dim Descrizione As String = Utility.GetCodeValue(DBData, config.Tabella, Current(config.Campo), config.CampoCodice, config.CampoDescrizione, config.FiltraDitta, config.Filtri, "", -1) & ""
                hashGetCode.Add(Key, Descrizione)
                WorkSheet.Cells(ContaRighe, ContaColonne).Value = Descrizione
              End If
            Else
              Dim valoriConcatenati As String = ""
              ' Each code in a list is trimmed and resolved on its own; for "A, B" the pieces "A"
              ' and " B" become keys ending in "A" and "B", and blank pieces are skipped.
              For Each value As String In (Current(config.Campo) & "").Trim.TrimStart(",").Split(",")
                If Not If(value, "").Trim = "" Then
                  If hashGetCode.ContainsKey(config.Tabella & "," & config.CampoCodice & "," & config.CampoDescrizione & "," & If(value, "").Trim) Then
                    valoriConcatenati = valoriConcatenati & hashGetCode(config.Tabella & "," & config.CampoCodice & "," & config.CampoDescrizione & "," & If(value, "").Trim) & ","
                  Else
                    Dim Descrizione As String = Utility.GetCodeValue(DBData, config.Tabella, If(value, "").Trim, config.CampoCodice, config.CampoDescrizione, config.FiltraDitta, config.Filtri, "", -1) & ""
                    hashGetCode.Add(config.Tabella & "," & config.CampoCodice & "," & config.CampoDescrizione & "," & If(value, "").Trim, Descrizione)
                    valoriConcatenati = valoriConcatenati & Descrizione & ","
                  End If
                End If
              Next
              ' Removes the trailing separator and any leading commas left by empty descriptions;
              ' for descriptions "" and "Beta" the text ",Beta," becomes "Beta".
              If valoriConcatenati.EndsWith(",") Then valoriConcatenati = valoriConcatenati.TrimEnd(",").TrimStart(",")
              WorkSheet.Cells(ContaRighe, ContaColonne).Value = valoriConcatenati
            End If
          End If
        End If
      ' Same lookup and cache as cd, but only the description is written, in a single column,
      ' which matches the single header column for this type.
      Case "dd"
        If config.UsaValoreInLingua Then
          If config.Filtri Is Nothing Then config.Filtri = New Specialized.StringCollection
          config.Filtri.Add("(LINGUA IS NULL OR LINGUA ='" & Replace(Login.Lingua, "'", "''") & "')")
        End If
        If GestisciDD IsNot Nothing Then
          GestisciDD.Invoke(DBSys, DBData, config, WorkSheet, ContaRighe, ContaColonne, Current, hashGetCode, hashNazioni, hashUsers, hashBancaClie)
        Else
          WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleBlack"
          If Not (Current(config.Campo) & "").Trim = "" AndAlso Not config.Tabella Is Nothing AndAlso config.Tabella <> "" Then
            If (Current(config.Campo) & "").Trim.TrimStart(",").Split(",").Length <= 1 Then
              Dim Key As String = config.Tabella & "," & config.CampoCodice & "," & config.CampoDescrizione & "," & Current(config.Campo)
              If hashGetCode.ContainsKey(Key) Then
                WorkSheet.Cells(ContaRighe, ContaColonne).Value = hashGetCode(Key)
              Else
                Dim Descrizione As String = Utility.GetCodeValue(DBData, config.Tabella, Current(config.Campo), config.CampoCodice, config.CampoDescrizione, config.FiltraDitta, config.Filtri, "", -1) & ""
                hashGetCode.Add(Key, Descrizione)
                WorkSheet.Cells(ContaRighe, ContaColonne).Value = Descrizione
              End If
            Else
              Dim valoriConcatenati As String = ""
              For Each value As String In (Current(config.Campo) & "").Trim.TrimStart(",").Split(",")
                If Not If(value, "").Trim = "" Then
                  If hashGetCode.ContainsKey(config.Tabella & "," & config.CampoCodice & "," & config.CampoDescrizione & "," & If(value, "").Trim) Then
                    valoriConcatenati = valoriConcatenati & hashGetCode(config.Tabella & "," & config.CampoCodice & "," & config.CampoDescrizione & "," & If(value, "").Trim) & ","
                  Else
                    Dim Descrizione As String = Utility.GetCodeValue(DBData, config.Tabella, If(value, "").Trim, config.CampoCodice, config.CampoDescrizione, config.FiltraDitta, config.Filtri, "", -1) & ""
                    hashGetCode.Add(config.Tabella & "," & config.CampoCodice & "," & config.CampoDescrizione & "," & If(value, "").Trim, Descrizione)
                    valoriConcatenati = valoriConcatenati & Descrizione & ","
                  End If
                End If
              Next
              If valoriConcatenati.EndsWith(",") Then valoriConcatenati = valoriConcatenati.TrimEnd(",").TrimStart(",")
              WorkSheet.Cells(ContaRighe, ContaColonne).Value = valoriConcatenati
            End If
          End If
        End If
      ' Single-column variant that writes "code - description"; for lists, each code is paired
      ' with its own description, as in "A - Alpha,B - Beta".
      Case "cd-dd"
        If config.UsaValoreInLingua Then
          If config.Filtri Is Nothing Then config.Filtri = New Specialized.StringCollection
          config.Filtri.Add("(LINGUA IS NULL OR LINGUA ='" & Replace(Login.Lingua, "'", "''") & "')")
        End If
        If GestisciCD_DD IsNot Nothing Then
          GestisciCD_DD.Invoke(DBSys, DBData, config, WorkSheet, ContaRighe, ContaColonne, Current, hashGetCode, hashNazioni, hashUsers, hashBancaClie)
        Else
          WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleBlack"
          If Not (Current(config.Campo) & "").Trim = "" AndAlso Not config.Tabella Is Nothing AndAlso config.Tabella <> "" Then
            If (Current(config.Campo) & "").Trim.TrimStart(",").Split(",").Length <= 1 Then
              Dim Key As String = config.Tabella & "," & config.CampoCodice & "," & config.CampoDescrizione & "," & Current(config.Campo)
              If hashGetCode.ContainsKey(Key) Then
                WorkSheet.Cells(ContaRighe, ContaColonne).Value = Current(config.Campo) & " - " & hashGetCode(Key)
              Else
                Dim Descrizione As String = Utility.GetCodeValue(DBData, config.Tabella, Current(config.Campo), config.CampoCodice, config.CampoDescrizione, config.FiltraDitta, config.Filtri, "", -1) & ""
                hashGetCode.Add(Key, Descrizione)
                WorkSheet.Cells(ContaRighe, ContaColonne).Value = Current(config.Campo) & " - " & Descrizione
              End If
            Else
              Dim valoriConcatenati As String = ""
              For Each value As String In (Current(config.Campo) & "").Trim.TrimStart(",").Split(",")
                If Not If(value, "").Trim = "" Then
                  If hashGetCode.ContainsKey(config.Tabella & "," & config.CampoCodice & "," & config.CampoDescrizione & "," & If(value, "").Trim) Then
                    valoriConcatenati = valoriConcatenati & If(value, "").Trim & " - " & hashGetCode(config.Tabella & "," & config.CampoCodice & "," & config.CampoDescrizione & "," & If(value, "").Trim) & ","
                  Else
                    Dim Descrizione As String = Utility.GetCodeValue(DBData, config.Tabella, If(value, "").Trim, config.CampoCodice, config.CampoDescrizione, config.FiltraDitta, config.Filtri, "", -1) & ""
                    hashGetCode.Add(config.Tabella & "," & config.CampoCodice & "," & config.CampoDescrizione & "," & If(value, "").Trim, Descrizione)
                    valoriConcatenati = valoriConcatenati & If(value, "").Trim & " - " & Descrizione & ","
                  End If
                End If
              Next
              If valoriConcatenati.EndsWith(",") Then valoriConcatenati = valoriConcatenati.TrimEnd(",").TrimStart(",")
              WorkSheet.Cells(ContaRighe, ContaColonne).Value = valoriConcatenati
            End If
          End If
        End If
      ' Resolves each code through the language tables of the connection named by the second Tipo
      ' part, and joins the results with ", ".
      Case "dd-lang"
        Dim tipoStruct() As String = config.Tipo.Split(",")
        ' "dd-lang" on its own uses DBDATA; "dd-lang,DBSYS" queries the system connection, and any
        ' other name throws NotSupportedException.
        Dim dbstring As String = If(tipoStruct.Count > 1, tipoStruct(1), "DBDATA")
        Dim db As OdbcConnection
        Select Case TelnoVan.Extensions.DBSelectionExtensions.DBSelectionFromString(dbstring)
          Case TelnoVan.TelnoVan.DBSelection.DBDATA
            db = DBData
          Case TelnoVan.TelnoVan.DBSelection.DBSYS
            db = DBSys
          Case Else
            Throw New NotSupportedException("Possibili usare solo DBDATA e DBSYS")
        End Select

        WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleBlack"

        Dim lista As New List(Of String)
        ' RemoveEmptyEntries drops blank pieces, so "A,,B" resolves only A and B; the pieces are
        ' not trimmed.
        For Each codiceValore As String In (Current(config.Campo) & "").Trim.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
          ' The key includes the full Tipo and the login language, so the same code read through a
          ' different connection or language is cached separately.
          Dim key = SafeJoin({config.Tabella, config.CampoCodice, config.CampoDescrizione, config.Tipo, codiceValore, Me.Login.Lingua}, ":"c, "\"c)

          Dim sDescr As String = ""
          If Not hashDescLang.TryGetValue(key, sDescr) Then
            sDescr = Me.FunzioniLingue.CalcolaDescrizioneInLingua(db, config.Tabella, codiceValore, Me.Login.Lingua, config.FiltraDitta)
            ' When no translation is found, the code itself is shown and cached, so missing
            ' translations are not queried again.
            If If(sDescr, "").Trim = "" Then
              sDescr = codiceValore
            End If
            hashDescLang(key) = sDescr
          End If
          If If(sDescr, "").Trim <> "" Then
            lista.Add(sDescr)
          End If
        Next
        ' String.Join over an empty list writes an empty string, for example when the field is
        ' blank.
        WorkSheet.Cells(ContaRighe, ContaColonne).Value = String.Join(", ", lista)

      Case "indirizzo"
        If GestisciIndirizzo IsNot Nothing Then
          GestisciIndirizzo.Invoke(DBSys, DBData, config, WorkSheet, ContaRighe, ContaColonne, Current, hashGetCode, hashNazioni, hashUsers, hashBancaClie)
        Else
          WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleBlack"
          ' The field holds a numeric address key; blank and zero leave the cell empty, and
          ' non-numeric text throws in the comparison.
          If Not (Current(config.Campo) & "").Trim = "" AndAlso (Current(config.Campo) & "").Trim <> 0 Then
            Dim indirizzo As PWKernel.FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, CInt((Current(config.Campo) & "").Trim))
            ' An address key that returns no record (Codice <= 0) throws, which stops the whole
            ' report.
            If indirizzo.Codice <= 0 Then Throw New Exception("er_PrelevaAnagraficaIndirizzo_" & (Current(config.Campo) & "").Trim)
            ' The layout is street, comma, house number, then postcode, locality and province
            ' separated by spaces; the nation description is appended below when a nation code is
            ' set.
            WorkSheet.Cells(ContaRighe, ContaColonne).Value = indirizzo.Via & "," & indirizzo.Civico & " " & indirizzo.CAP & " " & indirizzo.Localita & " " & indirizzo.Provincia
            ' Nation descriptions come from an_nazioni on DBData and are cached by nation code in
            ' hashNazioni.
            If indirizzo.Nazione > 0 Then
              If hashNazioni.ContainsKey(indirizzo.Nazione) Then
                WorkSheet.Cells(ContaRighe, ContaColonne).Value &= " " & hashNazioni(indirizzo.Nazione)
              Else
                Dim Nazione As String = Utility.GetCodeValue(DBData, "an_nazioni", indirizzo.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & ""
                hashNazioni.Add(indirizzo.Nazione, Nazione)
                WorkSheet.Cells(ContaRighe, ContaColonne).Value &= " " & Nazione
              End If
            End If
          End If
        End If
      Case "contatto"
        If GestisciContatto IsNot Nothing Then
          GestisciContatto.Invoke(DBSys, DBData, config, WorkSheet, ContaRighe, ContaColonne, Current, hashGetCode, hashNazioni, hashUsers, hashBancaClie)
        Else
          WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleBlack"
          ' Same blank-and-zero check as indirizzo; the contact key must parse as an Integer.
          If Not (Current(config.Campo) & "").Trim = "" AndAlso (Current(config.Campo) & "").Trim <> 0 Then
            Dim contatto As PWKernel.FunzioniElementi.AnagraficaContatti = FunzioniElementi.PrelevaContatto(DBData, Integer.Parse((Current(config.Campo) & "").Trim))
            ' A contact with an empty Codice counts as not found and throws, which stops the
            ' report.
            If If(contatto.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaContatto_" & (Current(config.Campo) & "").Trim)
            WorkSheet.Cells(ContaRighe, ContaColonne).Value = contatto.Descrizione
            ' Phone and fax are appended only when present, giving for example "Office Tel: 123
            ' Fax: 456".
            If If(contatto.Telefono, "").Trim <> "" Then WorkSheet.Cells(ContaRighe, ContaColonne).Value &= " Tel: " & contatto.Telefono
            If If(contatto.Fax, "").Trim <> "" Then WorkSheet.Cells(ContaRighe, ContaColonne).Value &= " Fax: " & contatto.Fax
          End If
        End If
      Case "bancacliente"
        If GestisciBancaCliente IsNot Nothing Then
          GestisciBancaCliente.Invoke(DBSys, DBData, config, WorkSheet, ContaRighe, ContaColonne, Current, hashGetCode, hashNazioni, hashUsers, hashBancaClie)
        Else
          WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleBlack"
          If Not (Current(config.Campo) & "").Trim = "" Then
            Dim banca As New PWKernel.FunzioniAnagrafiche.Banca
            ' Banks are cached by trimmed code; a cache miss loads the bank from DBData, and only
            ' banks that are found get cached, since a missing bank throws first.
            If hashBancaClie.ContainsKey((Current(config.Campo) & "").Trim) Then
              banca = hashBancaClie((Current(config.Campo) & "").Trim)
            Else
              banca = FunzioniAnagrafiche.RecuperaBanca(DBData, (Current(config.Campo) & "").Trim)
              If If(banca.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaBanca_" & (Current(config.Campo) & "").Trim)
              hashBancaClie.Add((Current(config.Campo) & "").Trim, banca)
            End If
            WorkSheet.Cells(ContaRighe, ContaColonne).Value = banca.Descrizione
            ' When the bank has no description, the row's BANCACLIENTE column is used instead, so
            ' the data rows must contain a column with that name.
            If WorkSheet.Cells(ContaRighe, ContaColonne).Value = "" Then WorkSheet.Cells(ContaRighe, ContaColonne).Value = (Current("BANCACLIENTE") & "").Trim
            ' ABI and CAB are left-padded with zeros to five characters, so "123" shows as
            ' "00123".
            WorkSheet.Cells(ContaRighe, ContaColonne).Value &= " (ABI : " & banca.Abi.PadLeft(5, "0") & " CAB : " & banca.Cab.PadLeft(5, "0") & ")"
          End If
        End If
      ' Two-column layout like cd, with the code and then the description, but the description
      ' comes from DBSys and ignores FiltraDitta.
      Case "banca"
        If GestisciBanca IsNot Nothing Then
          GestisciBanca.Invoke(DBSys, DBData, config, WorkSheet, ContaRighe, ContaColonne, Current, hashGetCode, hashNazioni, hashUsers, hashBancaClie)
        Else
          WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleBlack"
          WorkSheet.Cells(ContaRighe, ContaColonne).Value = Current(config.Campo)
          ContaColonne = ContaColonne + 1

          WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleBlack"
          If Not (Current(config.Campo) & "").Trim = "" AndAlso Not config.Tabella Is Nothing AndAlso config.Tabella <> "" Then
            ' The cached description is reused without adding the company filter again; the filter
            ' is added only on a cache miss.
            If hashGetCode.ContainsKey(config.Tabella & "," & config.CampoCodice & "," & config.CampoDescrizione & "," & Current(config.Campo)) Then
              WorkSheet.Cells(ContaRighe, ContaColonne).Value = hashGetCode(config.Tabella & "," & config.CampoCodice & "," & config.CampoDescrizione & "," & Current(config.Campo))
            Else
              ' Rows with no company code or an empty one, or with the login's company, are
              ' accepted.
              If config.Filtri Is Nothing Then config.Filtri = New Specialized.StringCollection
              config.Filtri.Add("(CODICEAZIENDA IS NULL OR CODICEAZIENDA = '' OR CODICEAZIENDA = '" & Replace(Me.Login.Azienda, "'", "''") & "')")
              Dim Descrizione As String = Utility.GetCodeValue(DBSys, config.Tabella, Current(config.Campo), config.CampoCodice, config.CampoDescrizione, False, config.Filtri, "", -1) & ""
              hashGetCode.Add(config.Tabella & "," & config.CampoCodice & "," & config.CampoDescrizione & "," & Current(config.Campo), Descrizione)
              WorkSheet.Cells(ContaRighe, ContaColonne).Value = Descrizione
            End If
          End If
        End If
      ' User descriptions come from DBSys and are cached in hashUsers under "table,code", a key
      ' that shares its space with pw_group.
      Case "pw_user"
        If GestisciPWUser IsNot Nothing Then
          GestisciPWUser.Invoke(DBSys, DBData, config, WorkSheet, ContaRighe, ContaColonne, Current, hashGetCode, hashNazioni, hashUsers, hashBancaClie)
        Else
          WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleBlack"
          Dim Descrizione As String = ""
          If Not (Current(config.Campo) & "").Trim = "" Then
            If (Current(config.Campo) & "").Trim.TrimStart(",").Split(",").Length <= 1 Then
              ' The single-code key uses the raw value, untrimmed, as written in the field.
              If hashUsers.ContainsKey(config.Tabella & "," & Current(config.Campo)) Then
                WorkSheet.Cells(ContaRighe, ContaColonne).Value = hashUsers(config.Tabella & "," & Current(config.Campo))
              Else
                Descrizione = Utility.GetCodeValue(DBSys, config.Tabella, Current(config.Campo) & "", config.CampoCodice, config.CampoDescrizione, False, config.Filtri, "", -1) & ""
                hashUsers.Add(config.Tabella & "," & Current(config.Campo), Descrizione)
                WorkSheet.Cells(ContaRighe, ContaColonne).Value = Descrizione
              End If
            Else
              ' Each code in a list is used untrimmed, and the descriptions are joined with
              ' commas; trailing and leading commas are then trimmed as in the cd case.
              For Each value As String In (Current(config.Campo) & "").Trim.TrimStart(",").Split(",")
                If hashUsers.ContainsKey(config.Tabella & "," & value) Then
                  Descrizione &= hashUsers(config.Tabella & "," & value)
                  Descrizione &= ","
                Else
                  Dim DescrizioneUtente As String = Utility.GetCodeValue(DBSys, config.Tabella, value & "", config.CampoCodice, config.CampoDescrizione, False, config.Filtri, "", -1) & ""
                  hashUsers.Add(config.Tabella & "," & value, DescrizioneUtente)
                  Descrizione &= DescrizioneUtente
                  Descrizione &= ","
                End If
              Next
              If Descrizione.EndsWith(",") Then Descrizione = Descrizione.TrimEnd(",").TrimStart(",")
              WorkSheet.Cells(ContaRighe, ContaColonne).Value = Descrizione
            End If
          End If
        End If
      ' Single-value lookup on DBSys with the same hashUsers cache and "table,code" key as
      ' pw_user; groups and users stay apart only if their Tabella values differ.
      Case "pw_group"
        If GestisciPWGroup IsNot Nothing Then
          GestisciPWGroup.Invoke(DBSys, DBData, config, WorkSheet, ContaRighe, ContaColonne, Current, hashGetCode, hashNazioni, hashUsers, hashBancaClie)
        Else
          WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleBlack"
          If Not (Current(config.Campo) & "").Trim = "" Then
            If hashUsers.ContainsKey(config.Tabella & "," & Current(config.Campo)) Then
              WorkSheet.Cells(ContaRighe, ContaColonne).Value = hashUsers(config.Tabella & "," & Current(config.Campo))
            Else
              Dim Descrizione As String = Utility.GetCodeValue(DBSys, config.Tabella, Current(config.Campo) & "", config.CampoCodice, config.CampoDescrizione, False, config.Filtri, "", -1) & ""
              hashUsers.Add(config.Tabella & "," & Current(config.Campo), Descrizione)
              WorkSheet.Cells(ContaRighe, ContaColonne).Value = Descrizione
            End If
          End If
        End If
      ' special and note have no default rendering; without a callback the cell stays empty, but
      ' the column still advances below.
      Case "special"
        If GestisciSpecial IsNot Nothing Then
          GestisciSpecial.Invoke(DBSys, DBData, config, WorkSheet, ContaRighe, ContaColonne, Current, hashGetCode, hashNazioni, hashUsers, hashBancaClie)
        End If
      Case "note"
        If GestisciNote IsNot Nothing Then
          GestisciNote.Invoke(DBSys, DBData, config, WorkSheet, ContaRighe, ContaColonne, Current, hashGetCode, hashNazioni, hashUsers, hashBancaClie)
        End If
      Case "oragiorno"
        WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleOraGiorno"
        ' Only string values are parsed, using the invariant "hh:mm" pattern; other types leave
        ' the cell styled but empty.
        If TypeOf (Current(config.Campo)) Is String Then
          Dim tmpspan As New TimeSpan

          If TimeSpan.TryParseExact(Current(config.Campo), "hh\:mm", Globalization.CultureInfo.InvariantCulture, tmpspan) Then
            ' Excel stores times as fractions of a day, so "08:30" becomes 8.5 / 24 ≈ 0.354 and
            ' displays as 08:30 in StyleOraGiorno.
            WorkSheet.Cells(ContaRighe, ContaColonne).Value = Math.Min(24, tmpspan.TotalHours) / 24
          End If
        End If
      ' Turns a numeric duration into a TimeSpan using the source unit, then writes it in the
      ' chosen display unit; a blank source leaves the cell untouched.
      Case "durata"
        If Not (Current(config.Campo) & "").Trim = "" Then
          Dim tmpspan As New TimeSpan
          Dim unità As String = "minuti"
          Dim outputformat As String = "formato"
          ' Tipo takes the form durata,<source unit>,<display unit>, e.g. "durata,minuti,ore",
          ' where 90 is shown as 1.5. A missing part takes its default, minuti or formato.
          Dim parametriTipo() As String = config.Tipo.Split(",")
          If parametriTipo.Count > 0 Then
            Select Case If(parametriTipo.Count > 1, parametriTipo(1), unità)
              Case "minuti"
                ' Only Int32, Single, Double and Decimal values are converted; any other type, or
                ' an unknown unit name, leaves the span at zero.
                If TypeOf (Current(config.Campo)) Is Int32 OrElse TypeOf (Current(config.Campo)) Is Single OrElse TypeOf (Current(config.Campo)) Is Double OrElse TypeOf (Current(config.Campo)) Is Decimal Then
                  tmpspan = TimeSpan.FromMinutes(CDbl(Current(config.Campo)))
                End If
              Case "ore"
                If TypeOf (Current(config.Campo)) Is Int32 OrElse TypeOf (Current(config.Campo)) Is Single OrElse TypeOf (Current(config.Campo)) Is Double OrElse TypeOf (Current(config.Campo)) Is Decimal Then
                  tmpspan = TimeSpan.FromHours(CDbl(Current(config.Campo)))
                End If
              Case "secondi"
                If TypeOf (Current(config.Campo)) Is Int32 OrElse TypeOf (Current(config.Campo)) Is Single OrElse TypeOf (Current(config.Campo)) Is Double OrElse TypeOf (Current(config.Campo)) Is Decimal Then
                  tmpspan = TimeSpan.FromSeconds(CDbl(Current(config.Campo)))
                End If
              Case "oreminuti"
                If TypeOf (Current(config.Campo)) Is Int32 OrElse TypeOf (Current(config.Campo)) Is Single OrElse TypeOf (Current(config.Campo)) Is Double OrElse TypeOf (Current(config.Campo)) Is Decimal Then
                  ' The oreminuti source keeps minutes in the decimal part, so 2.45 means 2 hours
                  ' and 45 minutes: Floor gives 2, and (2.45 − 2) × 100 gives 45.
                  tmpspan = New TimeSpan(Math.Floor(Current(config.Campo)), (Current(config.Campo) - Math.Floor(Current(config.Campo))) * 100, 0)
                End If
            End Select
          End If
          ' With NascondiZeroValore set, a zero span, including an unconvertible source, leaves
          ' the cell empty.
          If Not config.NascondiZeroValore OrElse tmpspan <> TimeSpan.Zero Then
            If parametriTipo.Count > 0 Then
              Select Case If(parametriTipo.Count > 2, parametriTipo(2), outputformat)
                Case "minuti"
                  WorkSheet.Cells(ContaRighe, ContaColonne).Style.VerticalAlignment = ExcelVerticalAlignment.Center
                  WorkSheet.Cells(ContaRighe, ContaColonne).Value = tmpspan.TotalMinutes
                  WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleDecimalBlack_Valori"
                Case "ore"
                  WorkSheet.Cells(ContaRighe, ContaColonne).Style.VerticalAlignment = ExcelVerticalAlignment.Center
                  WorkSheet.Cells(ContaRighe, ContaColonne).Value = tmpspan.TotalHours
                  WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleDecimalBlack_Valori"
                Case "secondi"
                  WorkSheet.Cells(ContaRighe, ContaColonne).Style.VerticalAlignment = ExcelVerticalAlignment.Center
                  WorkSheet.Cells(ContaRighe, ContaColonne).Value = tmpspan.TotalSeconds
                  WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleDecimalBlack_Valori"
                Case "oreminuti"
                  WorkSheet.Cells(ContaRighe, ContaColonne).Style.VerticalAlignment = ExcelVerticalAlignment.Center
                  ' The inverse of the source encoding: 135 minutes gives TotalHours 2.25, written
                  ' as 2 + 15 / 100 = 2.15.
                  WorkSheet.Cells(ContaRighe, ContaColonne).Value = Math.Floor(tmpspan.TotalHours) + tmpspan.Minutes / 100
                  WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleDecimalBlack_Valori"
                Case "formato"
                  WorkSheet.Cells(ContaRighe, ContaColonne).Style.VerticalAlignment = ExcelVerticalAlignment.Center
                  WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleBlackCenterOra"
                  ' The default output stores a fraction of a day for the "[h]:mm" style; 90
                  ' minutes becomes 1.5 / 24 = 0.0625 and shows 1:30, and spans over a day keep
                  ' counting hours.
                  WorkSheet.Cells(ContaRighe, ContaColonne).Value = tmpspan.TotalHours / 24
              End Select
            End If
          End If
        End If
    End Select

    ' Each case ends here with exactly one step forward; the default cd and banca paths step once
    ' more inside their case for the description column.
    ContaColonne = ContaColonne + 1
    Return True

  End Function

  ''' <summary>
  ''' Decides whether a column definition is shown. Autorizzazioni in the form "group,key" is
  ''' checked against HashFunzioni; an empty value or a single part always allows the column.
  ''' </summary>
  Public Function IsAutorizzato(config As PWKernel.Report.confReportXls) As Boolean
    Try
      Dim Autorizzato As Boolean = True
      ' A single part such as "group" has Count 1, so it never reaches the lookup and the column
      ' is shown.
      If If(config.Autorizzazioni, "").Trim() <> "" AndAlso If(config.Autorizzazioni, "").Trim.Split(",").Count > 1 Then
        Autorizzato = False
        ' A group missing from HashFunzioni keeps Autorizzato False, which hides the column.
        If Me.HashFunzioni.ContainsKey(If(config.Autorizzazioni, "").Trim.Split(",")(0)) Then
          Dim hashfunzionistr As Dictionary(Of String, String) = Me.HashFunzioni(If(config.Autorizzazioni, "").Trim.Split(",")(0))
          Dim chiavefunzione As String = If(If(config.Autorizzazioni, "").Trim.Split(",")(1), "")
          ' When the group is present, the key's value decides; "group,key" with that key set to
          ' "False" hides the column.
          If chiavefunzione <> "" AndAlso hashfunzionistr.ContainsKey(chiavefunzione) Then
            Autorizzato = Boolean.Parse(hashfunzionistr(chiavefunzione))
          Else
            ' A known group without this key, or an empty key part, allows the column.
            Autorizzato = True
          End If
        End If
      End If
      Return Autorizzato
    Catch ex As Exception
      ' Any failure, such as a stored value that Boolean.Parse rejects, is logged and hides the
      ' column rather than showing it.
      Utility.LogRecord(ex, Me.Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Builds one line describing a VAT exemption: number, validity range, ceiling amount and
  ''' remaining amount, with each label taken from LanguageVal or, when missing, from its own key
  ''' name. For a ceiling of 1000 with 250 used, the remaining amount is 750.00.
  ''' </summary>
  Public Shared Function GeneraTestoEsenzioneIVA(LanguageVal As Dictionary(Of String, String), EsenzioneInCorso As PWKernel.FunzioniElementi.DichiarazioneEsenzione) As String
    Try
      Dim riportaDescrizione As String = ""
      ' A missing translation leaves the raw key, such as "validadal", in the text rather than
      ' failing.
      If LanguageVal.ContainsKey("esenzionenumero") Then
        riportaDescrizione &= LanguageVal("esenzionenumero")
      Else
        riportaDescrizione &= "esenzionenumero"
      End If
      riportaDescrizione &= " " & EsenzioneInCorso.NumeroEsenzione & " "
      If LanguageVal.ContainsKey("validadal") Then
        riportaDescrizione &= LanguageVal("validadal")
      Else
        riportaDescrizione &= "validadal"
      End If
      ' Both validity dates must be yyyyMMdd strings; they are shown as dd/MM/yyyy regardless of
      ' culture.
      riportaDescrizione &= " " & Date.ParseExact(EsenzioneInCorso.DataInizio, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & " "
      If LanguageVal.ContainsKey("al") Then
        riportaDescrizione &= LanguageVal("al")
      Else
        riportaDescrizione &= "al"
      End If
      riportaDescrizione &= " " & Date.ParseExact(EsenzioneInCorso.DataFine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & " - "
      If LanguageVal.ContainsKey("valplafond") Then
        riportaDescrizione &= LanguageVal("valplafond")
      Else
        riportaDescrizione &= "valplafond"
      End If
      ' "N2" formats with the current culture's separators and two decimals.
      riportaDescrizione &= " " & EsenzioneInCorso.ValorePlafond.ToString("N2") & " "
      If LanguageVal.ContainsKey("residuo") Then
        riportaDescrizione &= LanguageVal("residuo")
      Else
        riportaDescrizione &= "residuo"
      End If
      ' The remaining amount is computed as ceiling minus used, so it can be negative when more
      ' has been used than the ceiling allows.
      riportaDescrizione &= " " & (EsenzioneInCorso.ValorePlafond - EsenzioneInCorso.ValoreUtilizzato).ToString("N2") & " "
      Return riportaDescrizione
    Catch ex As Exception
      ' Any failure, such as a date that does not match yyyyMMdd, returns Nothing instead of
      ' partial text.
      Return Nothing
    End Try
  End Function

End Class
