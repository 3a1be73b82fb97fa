' Builds the filter fragment of a document search query from a FiltriRicercaDocumenti object, and
' declares the DocumentProperty structure and the serializable filter class that the search reads.
' GeneraSQLRicerca_Filtri first turns any recipient or send-date filters into a list of document
' codes by querying the send table. It then expands the requested document types through
' vl_tipidoc and appends one " AND ..." clause for each filter that is set. The returned text has
' no leading WHERE, so callers append it after a condition of their own. Quoted text values go
' through TestoSQL, and any exception produces the fallback fragment that restricts TIPO to an
' empty value.
Imports System.Data.Odbc
Imports System.Globalization
Imports System.IO
Imports TelnoVan
Imports TelnoVan.Constants
Imports TelnoVan.Documents
Imports TelnoVan.Extensions

Partial Public Class FunzioniDocumentale

    ''' <summary>
    ''' Returns only a chain of " AND" clauses for the document table, never a full statement. The
    ''' send-table and type lookups run on DBData without a transaction, so the connection must
    ''' already be open. dataRegda is a yyyyMMdd integer, and zero or less means no lower bound on
    ''' the save date.
    ''' </summary>
    Public Shared Function GeneraSQLRicerca_Filtri(ByRef Utility As TelnoVan.TelnoVan, ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByRef DBData As Odbc.OdbcConnection, ByVal ListaTipiDocAutorizzati As String, ByVal dataRegda As Integer, ByVal Filtri As FiltriRicercaDocumenti) As String
        ' Assigned in the Try at the start of clause building, or by the Catch, so every path
        ' returns a fragment.
        Dim Result As String

        ' Any failure, including a bad Boolean in GRUPPO or a date that ParseExact rejects, is
        ' logged and replaced by the fallback fragment in the Catch.
        Try
            ' With no filters given, an empty filter object is used, so only the authorization
            ' clause on TIPO is produced.
            If Filtri Is Nothing Then
                Filtri = New FunzioniDocumentale.FiltriRicercaDocumenti
            End If

            ' Set only when at least one send filter is present. It later forces either a CODICE
            ' list or an empty result.
            Dim filtroCodiceInv As Boolean = False
            Dim listaCodiciInvio As String = ""
            Dim SQLInvio As String = ""
            ' These objects are reused by the send query and the type lookup.
            Dim cmbDB As OdbcCommand = Nothing
            Dim DADocs As OdbcDataAdapter = Nothing
            Dim dt As DataTable = Nothing

            ' The send table is queried only when a recipient or at least one valid send date is
            ' given.
            If (Filtri.DestinatarioInvio & "").Trim = "" AndAlso Not Utility.IsDate(Filtri.DataInvioDa & "") AndAlso Not Utility.IsDate(Filtri.DataInvioA & "") Then
                'non ci sono filtri e nn devo cercare nella tabella degli invii
            Else
                filtroCodiceInv = True
                Dim parametriInvio As New List(Of String)
                SQLInvio = "SELECT CODICE FROM"
                ' When the start date is valid and, compared as text, later than the first day of
                ' the previous year (for a current year Y the threshold is Y-1 followed by 0101),
                ' the narrower view vl_arch_docinv_l2y is read. Otherwise the full dt_arch_docinv
                ' table is read.
                If Utility.IsDate((Filtri.DataInvioDa & "").Trim) AndAlso Filtri.DataInvioDa > (Date.Now.Year - 1 & "0101") Then
                    SQLInvio = SQLInvio & " vl_arch_docinv_l2y"
                Else
                    SQLInvio = SQLInvio & " dt_arch_docinv"
                End If
                ' Send rows with no company, or with the logged-in company, both match. The
                ' company is the first bound value.
                SQLInvio = SQLInvio & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
                parametriInvio.Add(Login.Azienda & "")
                If (Filtri.DestinatarioInvio & "").Trim <> "" Then
                    ' Recipients are split on commas without trimming, so each piece is bound
                    ' exactly as written, spaces included.
                    Dim destinatari As String() = Filtri.DestinatarioInvio.Split(","c)
                    ' One "?" marker is generated per recipient, so the marker count always equals
                    ' the number of values added next. For example, "a,b" gives "IN (?,?)".
                    SQLInvio = SQLInvio & " AND DESTINATARIO IN (" & String.Join(",", Enumerable.Repeat("?", destinatari.Length)) & ")"
                    parametriInvio.AddRange(destinatari)
                End If
                ' The date text is appended unquoted after the IsDate check and compared with the
                ' integer form of DATAORAINVIO that SQL_ConvertDateToInt produces.
                If Utility.IsDate(Filtri.DataInvioDa & "") Then SQLInvio = SQLInvio & " AND " & Utility.SQL_ConvertDateToInt("DATAORAINVIO") & ">=" & Filtri.DataInvioDa
                If Utility.IsDate(Filtri.DataInvioA & "") Then SQLInvio = SQLInvio & " AND " & Utility.SQL_ConvertDateToInt("DATAORAINVIO") & "<=" & Filtri.DataInvioA

                cmbDB = New OdbcCommand(SQLInvio, DBData)
                ' ODBC binds by position, so the values follow the order of their markers: the
                ' company first, then each recipient.
                For Each valoreInvio As String In parametriInvio
                    cmbDB.Parameters.AddWithValue("?", valoreInvio)
                Next
                Dim DR As OdbcDataReader = cmbDB.ExecuteReader
                Do While DR.Read
                    ' Each code is followed by a comma. For example, codes 5 and 9 give "5,9,"
                    ' before the trim below.
                    listaCodiciInvio = listaCodiciInvio & DR("CODICE") & ","
                Loop
                DR.Close()
                If listaCodiciInvio.EndsWith(",") Then
                    listaCodiciInvio = listaCodiciInvio.TrimEnd(","c)
                End If
            End If

            ' Every clause begins with " AND", so the fragment depends on the caller's own
            ' preceding condition.
            Result = ""
            If (ListaTipiDocAutorizzati & "").Trim <> "" Then
                ' Quotes are doubled, then each comma becomes a quote-comma-quote, turning
                ' "FAT,DDT" into IN('FAT','DDT').
                Result = Result & " AND TIPO IN('" & TestoSQL(ListaTipiDocAutorizzati).Replace(",", "','") & "')"
            Else
                ' With no authorized types, only documents whose TIPO is empty can match.
                Result = Result & " AND TIPO=''"
            End If

            If (Filtri.TipoDoc & "").Trim <> "" Then
                Dim codiciTipo As String() = (Filtri.TipoDoc & "").Trim.Split(","c)
                ' The requested codes are bound as parameters. Each matching row says whether the
                ' code is a group and, if so, which types it covers.
                Dim _SQLTipo = "SELECT TIPIDOC,GRUPPO FROM vl_tipidoc WHERE CODICE IN (" & String.Join(",", Enumerable.Repeat("?", codiciTipo.Length)) & ")"
                cmbDB = New OdbcCommand(_SQLTipo, DBData)
                For Each codiceTipo As String In codiciTipo
                    cmbDB.Parameters.AddWithValue("?", codiceTipo)
                Next
                DADocs = New OdbcDataAdapter(cmbDB)
                dt = New DataTable
                DADocs.Fill(dt)
                Dim tipiFiltro As New List(Of String)
                For Each _irow As DataRow In dt.Rows
                    ' GRUPPO must read as True or False, or Boolean.Parse throws and the whole
                    ' fragment falls back.
                    If Not Boolean.Parse(CStr(_irow("GRUPPO"))) Then
                        ' For a row that is not a group, the whole trimmed TipoDoc filter text is
                        ' added.
                        tipiFiltro.Add((Filtri.TipoDoc & "").Trim)
                    Else
                        ' For a group, its TIPIDOC text is added. Since the list is joined and
                        ' split again on commas, a group holding "A,B" becomes IN ('A','B').
                        tipiFiltro.Add((_irow("TIPIDOC") & "").Trim)
                    End If
                Next
                ' When no row matches, no clause is added here, and only the authorization clause
                ' limits TIPO.
                If tipiFiltro.Count > 0 Then
                    Result = Result & " AND TIPO IN ('" & TestoSQL(String.Join(",", tipiFiltro)).Replace(",", "','") & "')"
                End If
            End If

            If (Filtri.NumeroDoc & "").Trim <> "" Then
                ' The text is wrapped in % on both sides for a contains match. Any % or _ typed by
                ' the user still act as LIKE wildcards.
                Result = Result & " AND NUMERO LIKE '%" & TestoSQL((Filtri.NumeroDoc & "").Trim) & "%'"
            End If
            If (Filtri.Referenza & "").Trim <> "" Then
                Result = Result & " AND RIFERIMENTO LIKE '%" & TestoSQL((Filtri.Referenza & "").Trim) & "%'"
            End If
            If (Filtri.DescrizioneDoc & "").Trim <> "" Then
                Result = Result & " AND DESCRIZIONE LIKE '%" & TestoSQL((Filtri.DescrizioneDoc & "").Trim) & "%'"
            End If
            If dataRegda > 0 Then
                ' The integer is read as yyyyMMdd and written as the start of that day in
                ' invariant format.
                Result = Result & " AND DATAORASALVATAGGIO>='" & DateTime.ParseExact(CStr(dataRegda), "yyyyMMdd", New DateTimeFormatInfo).ToString("yyyy-MM-dd 00:00:00", System.Globalization.CultureInfo.InvariantCulture) & "'"
            End If
            If Utility.IsDate((Filtri.DataRegistrazioneA & "").Trim) Then
                ' The upper bound uses 23:59:59, so the whole end day is included.
                Result = Result & " AND DATAORASALVATAGGIO<='" & DateTime.ParseExact(Filtri.DataRegistrazioneA, "yyyyMMdd", New DateTimeFormatInfo).ToString("yyyy-MM-dd 23:59:59", System.Globalization.CultureInfo.InvariantCulture) & "'"
            End If
            If Utility.IsDate((Filtri.DataDocumentoDa & "").Trim) Then
                ' DATA is compared unquoted against the trimmed text, which IsDate accepted.
                Result = Result & " AND DATA>= " & (Filtri.DataDocumentoDa & "").Trim
            End If
            If Utility.IsDate((Filtri.DataDocumentoA & "").Trim) Then
                Result = Result & " AND DATA<= " & (Filtri.DataDocumentoA & "").Trim
            End If
            If (Filtri.EleIntestatario & "").Trim <> "" Then
                Result = Result & " AND ELEINTESTATARIO IN ('" & TestoSQL((Filtri.EleIntestatario & "").Trim).Replace(",", "','") & "')"
            End If
            ' Documents are limited to the codes found in the send table. The existing note covers
            ' the case with no matching codes.
            If filtroCodiceInv Then
                If (listaCodiciInvio & "").Trim <> "" Then
                    Result = Result & " AND CODICE IN(" & listaCodiciInvio & ")"
                Else
                    'se non ci sono documenti non devo perdere tempo a fare la query su questi filtri
                    Result = Result & " AND CODICE=0"
                End If
            End If

            If (Filtri.NumeroProto & "").Trim <> "" Then
                Result = Result & " AND PROTOCOLLO LIKE '%" & TestoSQL((Filtri.NumeroProto & "").Trim) & "%'"
            End If
            If (Filtri.ClieFatt & "").Trim <> "" Then
                Result = Result & " AND CLIENTEFATTURAZIONE IN ('" & TestoSQL((Filtri.ClieFatt & "").Trim).Replace(",", "','") & "')"
            End If
            If (Filtri.Agente & "").Trim <> "" Then
                Result = Result & " AND AGENTE IN ('" & TestoSQL((Filtri.Agente & "").Trim).Replace(",", "','") & "')"
            End If
            If (Filtri.Capozona & "").Trim <> "" Then
                Result = Result & " AND CAPOZONA IN ('" & TestoSQL((Filtri.Capozona & "").Trim).Replace(",", "','") & "')"
            End If
            If (Filtri.Consorzio & "").Trim <> "" Then
                Result = Result & " AND CONSORZIO IN ('" & TestoSQL((Filtri.Consorzio & "").Trim).Replace(",", "','") & "')"
            End If
            If (Filtri.Associazione & "").Trim <> "" Then
                Result = Result & " AND ASSOCIAZIONE IN ('" & TestoSQL((Filtri.Associazione & "").Trim).Replace(",", "','") & "')"
            End If
            If (Filtri.Prodotto & "").Trim <> "" Then
                Result = Result & " AND PRODOTTO IN ('" & TestoSQL((Filtri.Prodotto & "").Trim).Replace(",", "','") & "')"
            End If
            If Utility.IsDate((Filtri.DataProtocolloDa & "").Trim) Then
                ' Unlike DATA, DATAPROTOCOLLO is compared as quoted text.
                Result = Result & " AND DATAPROTOCOLLO>='" & TestoSQL((Filtri.DataProtocolloDa & "").Trim) & "'"
            End If
            If Utility.IsDate((Filtri.DataProtocolloA & "").Trim) Then
                Result = Result & " AND DATAPROTOCOLLO<='" & TestoSQL((Filtri.DataProtocolloA & "").Trim) & "'"
            End If
            Dim importoDa As Decimal
            ' Amounts must use invariant format. For example, "1234.5" parses, while "1.234,5"
            ' fails and the filter is skipped without error.
            If (Filtri.ValValutaDa & "").Trim <> "" AndAlso Decimal.TryParse((Filtri.ValValutaDa & "").Trim, NumberStyles.Float, CultureInfo.InvariantCulture, importoDa) Then
                ' The bound is written back in invariant format, so the literal always has a dot
                ' separator.
                Result = Result & " AND IMPORTO>=" & importoDa.ToString(CultureInfo.InvariantCulture)
            End If
            Dim importoA As Decimal
            If (Filtri.ValValutaA & "").Trim <> "" AndAlso Decimal.TryParse((Filtri.ValValutaA & "").Trim, NumberStyles.Float, CultureInfo.InvariantCulture, importoA) Then
                Result = Result & " AND IMPORTO<=" & importoA.ToString(CultureInfo.InvariantCulture)
            End If
            If (Filtri.AnnoFiscale & "").Trim <> "" Then
                ' The value returned by ValidateString is placed inside quotes.
                Result = Result & " AND ANNOFISCALE = '" & Utility.ValidateString((Filtri.AnnoFiscale & "").Trim,TelnoVan.TelnoVan.MatchType.Intero) & "'"
            End If
            If (Filtri.IdSdI & "").Trim <> "" Then
                Result = Result & " AND IDSDI LIKE '%" & Utility.ValidateString((Filtri.IdSdI & "").Trim, TelnoVan.TelnoVan.MatchType.Intero) & "%'"
            End If
            If (Filtri.Ragione & "").Trim <> "" Then
                ' The same text is matched against RAGIONE or RAGIONEPA. The parentheses keep the
                ' OR inside this single AND term.
                Result = Result & " AND (RAGIONE LIKE '%" & Utility.ValidateString((Filtri.Ragione & "").Trim,TelnoVan.TelnoVan.MatchType.Intero) & "%' OR RAGIONEPA LIKE '%" & Utility.ValidateString((Filtri.Ragione & "").Trim, TelnoVan.TelnoVan.MatchType.Intero) & "%')"
            End If
            If (Filtri.Nome & "").Trim <> "" Then
                Result = Result & " AND NOME LIKE '%" & Utility.ValidateString((Filtri.Nome & "").Trim,TelnoVan.TelnoVan.MatchType.Intero) & "%'"
            End If
            If (Filtri.Cognome & "").Trim <> "" Then
                Result = Result & " AND COGNOME LIKE '%" & Utility.ValidateString((Filtri.Cognome & "").Trim,TelnoVan.TelnoVan.MatchType.Intero) & "%'"
            End If
            If (Filtri.CodiceFiscale & "").Trim <> "" Then
                Result = Result & " AND CODICEFISCALE LIKE '%" & Utility.ValidateString((Filtri.CodiceFiscale & "").Trim,TelnoVan.TelnoVan.MatchType.Intero) & "%'"
            End If
            If (Filtri.PartitaIVA & "").Trim <> "" Then
                Result = Result & " AND PARTITAIVA LIKE '%" & Utility.ValidateString((Filtri.PartitaIVA & "").Trim,TelnoVan.TelnoVan.MatchType.Intero) & "%'"
            End If
            If (Filtri.NumPrimoProtocollo & "").Trim <> "" Then
                Result = Result & " AND PRIMOPROTOCOLLO LIKE '%" & Utility.ValidateString((Filtri.NumPrimoProtocollo & "").Trim,TelnoVan.TelnoVan.MatchType.Intero) & "%'"
            End If
            If (Filtri.NumUltimoProtocollo & "").Trim <> "" Then
                Result = Result & " AND ULTIMOPROTOCOLLO LIKE '%" & Utility.ValidateString((Filtri.NumUltimoProtocollo & "").Trim,TelnoVan.TelnoVan.MatchType.Intero) & "%'"
            End If
            ' The bounds from here to the end are appended unquoted after the same IsDate check on
            ' the untrimmed text.
            If Utility.IsDate((Filtri.ProtocolloDa & "")) Then
                Result = Result & " AND PERIODODA >=" & (Filtri.ProtocolloDa & "").Trim
            End If
            If Utility.IsDate((Filtri.ProtocolloA & "")) Then
                Result = Result & " AND PERIODOA <=" & (Filtri.ProtocolloA & "").Trim
            End If
            If Utility.IsDate((Filtri.DataChiusuraDa & "")) Then
                Result = Result & " AND DATACHIUSURA >=" & (Filtri.DataChiusuraDa & "").Trim
            End If
            If Utility.IsDate((Filtri.DataChiusuraA & "")) Then
                Result = Result & " AND DATACHIUSURA <=" & (Filtri.DataChiusuraA & "").Trim
            End If
            If Utility.IsDate((Filtri.DataPrimoProtocolloDa & "")) Then
                Result = Result & " AND DATAPRIMOPROTOCOLLO >=" & (Filtri.DataPrimoProtocolloDa & "").Trim
            End If
            If Utility.IsDate((Filtri.DataPrimoProtocolloA & "")) Then
                Result = Result & " AND DATAPRIMOPROTOCOLLO <=" & (Filtri.DataPrimoProtocolloA & "").Trim
            End If
            If Utility.IsDate((Filtri.DataUltimoProtocolloDa & "")) Then
                Result = Result & " AND DATAULTIMOPROTOCOLLO >=" & (Filtri.DataUltimoProtocolloDa & "").Trim
            End If
            If Utility.IsDate((Filtri.DataUltimoProtocolloA & "")) Then
                Result = Result & " AND DATAULTIMOPROTOCOLLO <=" & (Filtri.DataUltimoProtocolloA & "").Trim
            End If
            If Utility.IsDate((Filtri.DataAvvisoScadDa & "")) Then
                Result = Result & " AND DATAAVVISOSCAD >=" & (Filtri.DataAvvisoScadDa & "").Trim
            End If
            If Utility.IsDate((Filtri.DataAvvisoScadA & "")) Then
                Result = Result & " AND DATAAVVISOSCAD <=" & (Filtri.DataAvvisoScadA & "").Trim
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' This is the same fragment used when there are no authorized types, so a failure
            ' restricts the search instead of widening it.
            Result = " AND TIPO=''"
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a quoted SQL literal. For example,
    ''' O'Neil becomes O''Neil, and Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function TestoSQL(ByVal valore As String) As String
        Return (valore & "").Replace("'", "''")
    End Function

#Region "INNER CLASS"

    ''' <summary>
    ''' A value type holding one document's archive record. Callers treat a Codice of zero or less
    ''' as "not found", which is also the default of a new instance.
    ''' </summary>
    Public Structure DocumentProperty
        Public Inuse As Boolean
        Public UserInuse As String
        Public PrgInuse As String
        Public Ditta As String
        Public Stato As String
        Public Codice As Integer
        Public AliasCodice As Integer
        Public TipoDocumento As String
        Public Numero As String
        Public Data As Integer
        Public DataOraSalvataggio As Date
        Public UtenteProprietario As String
        Public File As String
        ''' <summary>
        ''' Decides how File is resolved into a real location by GetFullPath and by the delete
        ''' logic.
        ''' </summary>
        Public TipoPercorso As TipoPercorso
        Public TipoRiferimento As String
        Public Riferimento As String
        Public Versione As Integer
        Public Mime As String
        Public Descrizione As String
        Public Comunicazione As Integer
        Public Obsoleto As Boolean
        ''' <summary>
        ''' Other versions point to a current version through this code. When a version is deleted,
        ''' the versions pointing to it are re-pointed to the highest remaining code.
        ''' </summary>
        Public CodiceVersioneAtt As Integer
        Public StatoInvio As StatoInvioDocumento
        Public ControlloFile As ControlloFile
        Public ControlloFileUtente As ControlloFile
        Public EleIntestatario As String
        Public DocPadre As Integer
        Public Criptato As Boolean
        Public StatoApprovazione As TelnoVan.TelnoVan.StatoApprovazioneDoc
        ''' <summary>
        ''' A value greater than zero means a ticket is linked, and deleting the document removes
        ''' that ticket first.
        ''' </summary>
        Public ChiaveTicket As Integer
        Public UserApprovazione As String
        Public DataApprovazione As DateTime

        ''' <summary>
        ''' Relativo and PWArchivio are joined to their base folders with a backslash. Database and
        ''' Arxivar give an empty string, and any other type, such as Assoluto, returns File
        ''' unchanged.
        ''' </summary>
        Public Function GetFullPath(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin) As String
            Dim _filePath As String = File

            Select Case TipoPercorso
                Case FunzioniDocumentale.TipoPercorso.Relativo
                    _filePath = Login.RootPath & "\" & _filePath

                Case FunzioniDocumentale.TipoPercorso.PWArchivio
                    _filePath = Login.PWArchivioPath & "\" & _filePath

                Case FunzioniDocumentale.TipoPercorso.Database
                    _filePath = ""
                Case FunzioniDocumentale.TipoPercorso.Arxivar
                    _filePath = ""
                Case Else

            End Select

            Return _filePath
        End Function

        ''' <summary>
        ''' For Database and Arxivar documents, the path passed on is empty.
        ''' </summary>
        Public Function ToCryptDocument(Login As TelnoVan.TelnoVan.StrutturaLogin) As CryptDocument
            Return New CryptDocument(TipoPercorso, GetFullPath(Login), UtenteProprietario, Codice)
        End Function
        Public Function Exists(Login As TelnoVan.TelnoVan.StrutturaLogin) As Boolean
            ' A Database document counts as existing without any check. Every other type needs a
            ' non-empty path that exists on disk, so an Arxivar document never counts.
            Return Codice > 0 AndAlso (TipoPercorso = TipoPercorso.Database OrElse (GetFullPath(Login).IsNotEmpty AndAlso IO.File.Exists(GetFullPath(Login))))
        End Function
    End Structure


    <Runtime.Serialization.DataContract()>
    Partial Public Class FiltriRicercaDocumenti
        ''' <summary>
        ''' The parameterless constructor gives an object whose fields are all Nothing. The search
        ''' treats each Nothing field as an unset filter.
        ''' </summary>
        Public Sub New()
        End Sub
        ''' <summary>
        ''' EmitDefaultValue False leaves every Nothing field out of the serialized data, so only
        ''' the filters that are set are sent.
        ''' </summary>
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public AppOrig As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public DestinatarioInvio As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public DataInvioDa As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public DataInvioA As String

        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public TipoDoc As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public NumeroDoc As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public Referenza As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public DescrizioneDoc As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public DataRegistrazioneDa As String
        ''' <summary>
        ''' Read with ParseExact as yyyyMMdd. Text that passes IsDate but has another layout makes
        ''' the whole search fall back.
        ''' </summary>
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public DataRegistrazioneA As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public DataDocumentoDa As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public DataDocumentoA As String
        ''' <summary>
        ''' A comma-separated list that is turned into a quoted IN list.
        ''' </summary>
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public EleIntestatario As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public NumeroProto As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public ClieFatt As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public Agente As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public Capozona As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public Consorzio As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public Associazione As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public Prodotto As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public DataProtocolloDa As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public DataProtocolloA As String
        ''' <summary>
        ''' An invariant-culture decimal. Text that cannot be parsed adds no clause.
        ''' </summary>
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public ValValutaDa As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public ValValutaA As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public AnnoFiscale As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public IdSdI As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public Ragione As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public Nome As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public Cognome As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public CodiceFiscale As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public PartitaIVA As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public NumPrimoProtocollo As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public NumUltimoProtocollo As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public ProtocolloDa As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public ProtocolloA As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public DataChiusuraDa As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public DataChiusuraA As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public DataPrimoProtocolloDa As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public DataPrimoProtocolloA As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public DataUltimoProtocolloDa As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public DataUltimoProtocolloA As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public DataAvvisoScadDa As String
        <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public DataAvvisoScadA As String
    End Class

#End Region

End Class
