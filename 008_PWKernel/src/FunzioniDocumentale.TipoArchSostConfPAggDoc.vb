' Reads document-archive configuration from the company database over ODBC. It covers the distinct
' MIME types, the substitutive-archiving types, and, for each additional document field, its
' configuration, its descriptions and its default value. Every lookup except the MIME list has
' three overloads: one opens and closes its own connection from Login.DBAziendaString, one reuses
' a caller's open connection, and one also takes a transaction. The first two delegate to the
' third. The additional-parameter lookups first resolve the document's group type and, when that
' names a substitutive type, the category in its TipoDoc, so rows set for the whole category are
' merged with rows for the specific TipoDoc. Failures are logged with Login.Utente and come back
' as a Nothing result, not as exceptions.
Imports System.Data.Odbc
Imports System.IO
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniDocumentale

  ''' <summary>
  ''' Returns each distinct MIME value in dt_arch visible to the current company, or Nothing if the
  ''' query fails. Pass a transaction to run inside it, or Nothing to run on the connection alone.
  ''' The connection must already be open, and it is left open.
  ''' </summary>
  Public Function RecuperaDistinctListaMime(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As List(Of String)
    Dim Result As List(Of String)
    Try
      ' Visibility filter repeated in every query of this file: a row counts when DITTA is null,
      ' empty or equal to Login.Azienda, and STATO is null or empty. Shared rows and company rows
      ' are both read, so DISTINCT collapses a MIME type present in both.
      Dim SQLString As String = "SELECT DISTINCT MIME FROM dt_arch WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
      Dim DBCommand As OdbcCommand = Nothing
      ' With a transaction the command joins it, so the query sees the caller's uncommitted
      ' changes in that transaction.
      If DBDataTran Is Nothing Then
        DBCommand = New OdbcCommand(SQLString, DBData)
      Else
        DBCommand = New OdbcCommand(SQLString, DBData, DBDataTran)
      End If

      Dim DBAdapter As New OdbcDataAdapter(DBCommand)
      Dim table As New DataTable
      DBAdapter.Fill(table)
      Dim Righe As IEnumerator(Of DataRow) = table.Rows.GetEnumerator
      Dim TmpResult As New List(Of String)
      While Righe.MoveNext
        ' A NULL MIME value cannot be converted to String, so such a row is skipped.
        If Not IsDBNull(Righe.Current("MIME")) Then TmpResult.Add(Righe.Current("MIME"))
      End While
      ' Result is set only after the loop finishes, so a failure partway through yields Nothing
      ' rather than a partial list.
      Result = TmpResult
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Result = Nothing
    End Try
    Return Result
  End Function

#Region "Archiviazioni Sostitutive"

  ''' <summary>
  ''' Copies the current row of the enumerator into a new TipoArchSost, so the caller must already
  ''' have called MoveNext successfully. Concatenating with "" turns a DBNull column into an empty
  ''' string. Any failure, such as a missing column, is logged and gives Nothing.
  ''' </summary>
  Private Function RiempiStrutturaTipoArchSost(RigheDati As IEnumerator(Of DataRow)) As TipoArchSost
    Try
      Dim Result As New TipoArchSost
      Result.Codice = RigheDati.Current("CODICE") & ""
      Result.Descrizione = RigheDati.Current("DESCRIZIONE") & ""
      Result.TipoDoc = RigheDati.Current("TIPODOC") & ""
      Result.GiorniArchiviazione = RigheDati.Current("GIORNIARCHIVIAZIONE") & ""
      Return Result
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Opens its own connection, looks up the code without a transaction and closes the connection
  ''' again. Failures are logged and return Nothing.
  ''' </summary>
  Public Function RecuperaTipoArchiviazioneSostitutiva(Codice As String) As TipoArchSost
    Dim Result As TipoArchSost
    Dim DBData As New OdbcConnection
    Try
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()
      Result = RecuperaTipoArchiviazioneSostitutiva(DBData, Nothing, Codice)
      DBData.Close()
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Result = Nothing
    Finally
      ' Runs after an exception too, closing the connection when Open succeeded but the lookup
      ' failed before the explicit Close.
      If Not (DBData.State = ConnectionState.Closed) Then DBData.Close()
    End Try
    Return Result
  End Function

  ''' <summary>
  ''' Variant for a caller's already open connection without a transaction. The connection is not
  ''' closed here.
  ''' </summary>
  Public Function RecuperaTipoArchiviazioneSostitutiva(ByRef DBData As OdbcConnection, Codice As String) As TipoArchSost
    Dim Result As TipoArchSost
    Try
      Result = RecuperaTipoArchiviazioneSostitutiva(DBData, Nothing, Codice)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Result = Nothing
    End Try
    Return Result
  End Function

  ''' <summary>Ritorna lo struttura TipoArchSost che rappresenta il tipo di archiviazione sostitutiva richiesta</summary>
  Public Function RecuperaTipoArchiviazioneSostitutiva(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Codice As String) As TipoArchSost
    Dim Result As TipoArchSost
    Try
      Dim SQL As String = "SELECT * FROM an_tipidoc_archsost WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
      ' Codice & "" lets a Nothing code be trimmed like an empty one before it is passed through
      ' Utility.ValidateString and quoted into the filter on CODICE.
      SQL &= " AND CODICE = '" & Utility.ValidateString((Codice & "").Trim, CType(4, MatchType)) & "'"
      Dim DBCommand As OdbcCommand = Nothing
      If DBDataTran Is Nothing Then
        DBCommand = New OdbcCommand(SQL, DBData)
      Else
        DBCommand = New OdbcCommand(SQL, DBData, DBDataTran)
      End If
      Dim DBAdapter As New OdbcDataAdapter(DBCommand)
      Dim table As New DataTable
      DBAdapter.Fill(table)
      Dim Righe As IEnumerator(Of DataRow) = table.Rows.GetEnumerator
      Result = Nothing
      ' Only the first returned row is used. With no match Result stays Nothing, which the callers
      ' in this file reject by testing Codice.
      If Righe.MoveNext = True Then Result = RiempiStrutturaTipoArchSost(Righe)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Result = Nothing
    End Try
    Return Result
  End Function

#End Region

#Region "Parametri Aggiuntivi"

  ''' <summary>
  ''' Copies the current row into a new ConfigPAggDoc, so the caller must already have called
  ''' MoveNext. TIPO is mapped to a TipologiaCampo by Utility.RecuperaTipologiaCampoDaCodice, and
  ''' most other columns become empty strings when null. A mapping failure is logged and gives
  ''' Nothing.
  ''' </summary>
  Private Function RiempiStrutturaConfigPAggDoc(RigheDati As IEnumerator(Of DataRow)) As ConfigPAggDoc
    Try
      Dim Result As New ConfigPAggDoc
      Result.Categoria = RigheDati.Current("CATEGORIA") & ""
      Result.TipoDoc = RigheDati.Current("TIPODOC") & ""
      Result.Campo = (RigheDati.Current("CAMPO") & "")
      Result.TipologiaCampo = Utility.RecuperaTipologiaCampoDaCodice(RigheDati.Current("TIPO") & "")
      Result.ValorDefault = RigheDati.Current("VALOREDEFAULT") & ""
      Result.ListaValori = RigheDati.Current("LISTAVALORI") & ""
      Result.DBRif = RigheDati.Current("DBRIF") & ""
      Result.TabRif = RigheDati.Current("TABRIF") & ""
      Result.CodRif = RigheDati.Current("CODRIF") & ""
      Result.DescRif = RigheDati.Current("DESCRIF") & ""
      Result.Condizioni = RigheDati.Current("CONDIZIONI") & ""
      ' FILTRADITTA and FILTRASTATO are assigned without the & "" guard. A NULL in either column
      ' leaves the field at its default value.
      If Not IsDBNull(RigheDati.Current("FILTRADITTA")) Then Result.FiltraDitta = RigheDati.Current("FILTRADITTA")
      If Not IsDBNull(RigheDati.Current("FILTRASTATO")) Then Result.FiltraStato = RigheDati.Current("FILTRASTATO")
      Result.Obbligatorio = RigheDati.Current("OBBLIGATORIO") & ""
      Result.Ordine = RigheDati.Current("ORDINE") & ""
      Result.DipendenzaCampo = RigheDati.Current("DIPENDENZACAMPO") & ""
      Result.Lunghezza = RigheDati.Current("LUNGHEZZA") & ""
      Return Result
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Opens its own connection for the single-field lookup and always closes it, returning Nothing
  ''' on any failure.
  ''' </summary>
  Public Function RecuperaConfPAggDoc(TipoDoc As String, Campo As String) As ConfigPAggDoc
    Dim Result As ConfigPAggDoc
    Dim DBData As New OdbcConnection
    Try
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()
      Result = RecuperaConfPAggDoc(DBData, Nothing, TipoDoc, Campo)
      DBData.Close()
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Result = Nothing
    Finally
      If Not (DBData.State = ConnectionState.Closed) Then DBData.Close()
    End Try
    Return Result
  End Function

  ''' <summary>
  ''' Variant for a caller's open connection without a transaction. The connection stays open.
  ''' </summary>
  Public Function RecuperaConfPAggDoc(ByRef DBData As OdbcConnection, TipoDoc As String, Campo As String) As ConfigPAggDoc
    Dim Result As ConfigPAggDoc
    Try
      Result = RecuperaConfPAggDoc(DBData, Nothing, TipoDoc, Campo)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Result = Nothing
    End Try
    Return Result
  End Function

  ''' <summary>
  ''' Returns the configuration of field Campo for TipoDoc, or Nothing when no row matches or any
  ''' step fails. Both the group type and any substitutive type are read on the same connection and
  ''' transaction as the final query.
  ''' </summary>
  Public Function RecuperaConfPAggDoc(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, TipoDoc As String, Campo As String) As ConfigPAggDoc
    Dim Result As ConfigPAggDoc
    Try
      Dim RecTipoArch As TipoGruppoDoc = RecuperaTipoGruppoDoc(DBData, DBDataTran, TipoDoc, False)
      ' The group type must exist: a blank Codice throws, and the Catch turns that into a logged
      ' Nothing result.
      If (RecTipoArch.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaTipoGruppoDoc_" & TipoDoc)
      Dim TipoDocArchSost As TipoDocBeldezo = TipoDocBeldezo.Nessuno
      '' recupero il tipoDoc sotituto per avere i parametri aggiuntivi anche di un documento archiviato
      If (RecTipoArch.TipoArchSost & "").Trim <> "" Then
        ' The substitutive type's TipoDoc supplies the category whose category-wide rows also
        ' apply. A type that cannot be found throws on the next check.
        Dim RecTipoArchSost As TipoArchSost = RecuperaTipoArchiviazioneSostitutiva(DBData, DBDataTran, (RecTipoArch.TipoArchSost & "").Trim)
        If (RecTipoArchSost.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaTipoArchiviazioneSostitutiva_" & RecTipoArch.TipoArchSost)
        TipoDocArchSost = RecTipoArchSost.TipoDoc
      End If

      Dim SQL As String = "SELECT * FROM pw_pa_doc_conf WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') "
      SQL &= " AND ("
      ' The enum is concatenated as its number. For a TipoDoc of FATT whose substitutive type has
      ' category 3 the filter becomes ( (CATEGORIA = 3 AND TIPODOC = '') OR TIPODOC = 'FATT' ).
      ' Without a substitutive type only ( TIPODOC = 'FATT' ) remains.
      If TipoDocArchSost <> 0 Then SQL &= " (CATEGORIA = " & TipoDocArchSost & " AND TIPODOC = '') OR "
      SQL &= " TIPODOC = '" & Utility.ValidateString((TipoDoc & "").Trim, CType(4, MatchType)) & "' "
      SQL &= " )"
      SQL &= " AND CAMPO = '" & Utility.ValidateString((Campo & "").Trim, CType(4, MatchType)) & "'"
      SQL &= " ORDER BY TIPODOC"
      ' Utility.GetIEnumerator runs the query in the given transaction. A Nothing enumerator
      ' counts as failure, and the SQL text goes into the exception message that gets logged.
      Dim Righe As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SQL, Nothing)
      If Righe Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQL)
      Dim Tmp As New ConfigPAggDoc
      Result = Nothing
      ' Each matching row overwrites Result, so the last row read wins. The query is ordered by
      ' TIPODOC, so when a category-wide row and a TipoDoc row both match Campo, the TipoDoc row
      ' is returned.
      While Righe.MoveNext = True
        Tmp = RiempiStrutturaConfigPAggDoc(Righe)
        Result = Tmp
      End While
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Result = Nothing
    End Try
    Return Result
  End Function

  ''' <summary>
  ''' Opens its own connection for the list lookup and always closes it. SoloObbligatori is passed
  ''' through unchanged.
  ''' </summary>
  Public Function RecuperaListaConfPAggDoc(TipoDoc As String, Optional SoloObbligatori As Boolean = False) As ArrayList
    Dim Result As ArrayList
    Dim DBData As New OdbcConnection
    Try
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()
      Result = RecuperaListaConfPAggDoc(DBData, Nothing, TipoDoc, SoloObbligatori)
      DBData.Close()
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Result = Nothing
    Finally
      If Not (DBData.State = ConnectionState.Closed) Then DBData.Close()
    End Try
    Return Result
  End Function

  ''' <summary>
  ''' Variant for a caller's open connection without a transaction. The connection stays open.
  ''' </summary>
  Public Function RecuperaListaConfPAggDoc(ByRef DBData As OdbcConnection, TipoDoc As String, Optional SoloObbligatori As Boolean = False) As ArrayList
    Dim Result As ArrayList
    Try
      Result = RecuperaListaConfPAggDoc(DBData, Nothing, TipoDoc, SoloObbligatori)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Result = Nothing
    End Try
    Return Result
  End Function

  ''' <summary>
  ''' Returns every matching field as a ConfigPAggDoc in an ArrayList. The list is empty when
  ''' nothing matches and is Nothing on failure. Group and category resolution is the same as in
  ''' RecuperaConfPAggDoc.
  ''' </summary>
  Public Function RecuperaListaConfPAggDoc(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, TipoDoc As String, Optional SoloObbligatori As Boolean = False) As ArrayList
    Dim Result As ArrayList
    Try
      Dim RecTipoArch As TipoGruppoDoc = RecuperaTipoGruppoDoc(DBData, DBDataTran, TipoDoc, False)
      If (RecTipoArch.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaTipoGruppoDoc_" & TipoDoc)
      Dim TipoDocArchSost As TipoDocBeldezo = TipoDocBeldezo.Nessuno
      '' recupero il tipoDoc sotituto per avere i parametri aggiuntivi anche di un documento archiviato
      If (RecTipoArch.TipoArchSost & "").Trim <> "" Then
        Dim RecTipoArchSost As TipoArchSost = RecuperaTipoArchiviazioneSostitutiva(DBData, DBDataTran, (RecTipoArch.TipoArchSost & "").Trim)
        If (RecTipoArchSost.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaTipoArchiviazioneSostitutiva_" & RecTipoArch.TipoArchSost)
        TipoDocArchSost = RecTipoArchSost.TipoDoc
      End If

      Dim SQL As String = "SELECT * FROM pw_pa_doc_conf WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') "
      SQL &= " AND ("
      If TipoDocArchSost <> 0 Then SQL &= " (CATEGORIA = " & TipoDocArchSost & " AND TIPODOC = '') OR "
      SQL &= " TIPODOC = '" & Utility.ValidateString((TipoDoc & "").Trim, CType(4, MatchType)) & "' "
      SQL &= " )"
      ' With SoloObbligatori only rows whose OBBLIGATORIO is 1 are kept.
      If SoloObbligatori = True Then SQL &= " AND OBBLIGATORIO = 1"
      ' Ordered by ORDINE. Unlike the single-field lookup, a field set both for the category and
      ' for the TipoDoc appears twice here, once for each row.
      SQL &= " ORDER BY ORDINE"
      Dim Righe As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SQL, Nothing)
      If Righe Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQL)
      Dim Tmp As New ConfigPAggDoc
      Result = New ArrayList
      While Righe.MoveNext = True
        ' Each row becomes a new object, so the list items are distinct. A row that fails to map
        ' is added as Nothing.
        Tmp = RiempiStrutturaConfigPAggDoc(Righe)
        Result.Add(Tmp)
      End While
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Result = Nothing
    End Try
    Return Result
  End Function

  ''' <summary>
  ''' Opens its own connection for the description lookup and always closes it.
  ''' </summary>
  Public Function RecuperaListaDescrizioniParametriAgg(TipoDoc As String, Lingua As String) As Hashtable
    Dim Result As Hashtable
    Dim DBData As New OdbcConnection
    Try
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()
      Result = RecuperaListaDescrizioniParametriAgg(DBData, Nothing, TipoDoc, Lingua)
      DBData.Close()
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Result = Nothing
    Finally
      If Not (DBData.State = ConnectionState.Closed) Then DBData.Close()
    End Try
    Return Result
  End Function

  ''' <summary>
  ''' Variant for a caller's open connection without a transaction. The connection stays open.
  ''' </summary>
  Public Function RecuperaListaDescrizioniParametriAgg(ByRef DBData As OdbcConnection, TipoDoc As String, Lingua As String) As Hashtable
    Dim Result As Hashtable
    Try
      Result = RecuperaListaDescrizioniParametriAgg(DBData, Nothing, TipoDoc, Lingua)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Result = Nothing
    End Try
    Return Result
  End Function

  ''' <summary>
  ''' recupero la lista delle descrizioni dei parametri aggiuntivi
  ''' </summary>
  Public Function RecuperaListaDescrizioniParametriAgg(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, TipoDoc As String, Lingua As String) As Hashtable
    Dim Result As Hashtable
    Try
      ' The group and category resolution mirrors RecuperaConfPAggDoc, so descriptions written for
      ' a category apply to every TipoDoc in it. The result maps CAMPO to DESCRIZIONE as stored
      ' objects.
      Dim RecTipoArch As TipoGruppoDoc = RecuperaTipoGruppoDoc(DBData, DBDataTran, TipoDoc, False)
      If (RecTipoArch.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaTipoGruppoDoc_" & TipoDoc)
      Dim TipoDocArchSost As TipoDocBeldezo = TipoDocBeldezo.Nessuno
      '' recupero il tipoDoc sotituto per avere i parametri aggiuntivi anche di un documento archiviato
      If (RecTipoArch.TipoArchSost & "").Trim <> "" Then
        Dim RecTipoArchSost As TipoArchSost = RecuperaTipoArchiviazioneSostitutiva(DBData, DBDataTran, (RecTipoArch.TipoArchSost & "").Trim)
        If (RecTipoArchSost.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaTipoArchiviazioneSostitutiva_" & RecTipoArch.TipoArchSost)
        TipoDocArchSost = RecTipoArchSost.TipoDoc
      End If

      Dim SQLString As String = "SELECT * FROM pw_pa_doc_conf_desc WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
      SQLString &= " AND ("
      If TipoDocArchSost <> 0 Then SQLString &= " (CATEGORIA = " & TipoDocArchSost & " AND TIPODOC = '') OR "
      SQLString &= " TIPODOC = '" & Utility.ValidateString((TipoDoc & "").Trim, CType(4, MatchType)) & "' "
      SQLString &= " )"
      ' Lingua is lowercased before matching. A Nothing Lingua throws on ToLower, and the method
      ' then returns Nothing.
      SQLString &= " AND LINGUA='" & Utility.ValidateString(Lingua.ToLower, CType(4, MatchType)) & "'"
      SQLString &= " ORDER BY TIPODOC"
      Dim DBCommand As OdbcCommand = Nothing
      If DBDataTran Is Nothing Then
        DBCommand = New OdbcCommand(SQLString, DBData)
      Else
        DBCommand = New OdbcCommand(SQLString, DBData, DBDataTran)
      End If
      Dim DBAdapter As New OdbcDataAdapter(DBCommand)
      Dim table As New DataTable
      DBAdapter.Fill(table)
      Dim Righe As IEnumerator(Of DataRow) = table.Rows.GetEnumerator
      Dim TmpResult As New Hashtable
      While Righe.MoveNext = True
        ' A repeated CAMPO overwrites the earlier entry. If a category-wide row and a TipoDoc row in
        ' the same language both describe a field, the TipoDoc row, read last, is kept.
        TmpResult(Righe.Current("CAMPO")) = Righe.Current("DESCRIZIONE")
      End While
      ' The table is assigned only after every row is read, so a failure never returns a partial
      ' map.
      Result = TmpResult
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Result = Nothing
    End Try
    Return Result
  End Function

  ''' <summary>
  ''' Opens its own connection for the default-value lookup and always closes it. DefaultxTipoCampo
  ''' is passed through unchanged.
  ''' </summary>
  Public Function RecuperaValoreDefaultPAgg(TipoDoc As String, Campo As String, Optional DefaultxTipoCampo As Object = Nothing) As String
    Dim Result As String
    Dim DBData As New OdbcConnection
    Try
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()
      Result = RecuperaValoreDefaultPAgg(DBData, Nothing, TipoDoc, Campo, DefaultxTipoCampo)
      DBData.Close()
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Result = Nothing
    Finally
      If Not (DBData.State = ConnectionState.Closed) Then DBData.Close()

    End Try
    Return Result
  End Function

  ''' <summary>
  ''' Variant for a caller's open connection without a transaction. The connection stays open.
  ''' </summary>
  Public Function RecuperaValoreDefaultPAgg(ByRef dbData As OdbcConnection, TipoDoc As String, Campo As String, Optional DefaultxTipoCampo As Object = Nothing) As String
    Dim Result As String
    Try
      Result = RecuperaValoreDefaultPAgg(dbData, Nothing, TipoDoc, Campo, DefaultxTipoCampo)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Result = Nothing
    End Try
    Return Result
  End Function

  ''' <summary>
  ''' Returns the default text for field Campo of TipoDoc. A configured VALOREDEFAULT comes first,
  ''' then the caller's DefaultxTipoCampo, then a value picked by field type. Without any
  ''' configuration only DefaultxTipoCampo is used. Example: a Numero field with blank VALOREDEFAULT
  ''' and no DefaultxTipoCampo returns "0". The same field with VALOREDEFAULT " 10 " returns "10".
  ''' </summary>
  Public Function RecuperaValoreDefaultPAgg(ByRef dbData As OdbcConnection, ByRef dbDataTran As OdbcTransaction, TipoDoc As String, Campo As String, Optional DefaultxTipoCampo As Object = Nothing) As String
    Dim Result As String
    Try
      ' The configuration is read on the same connection and transaction. A blank Campo in it is
      ' taken to mean that no configuration exists.
      Dim ConfigPAgg As ConfigPAggDoc = RecuperaConfPAggDoc(dbData, dbDataTran, TipoDoc, Campo)
      'Se c'è una configurazione per il campo dato
      If (ConfigPAgg.Campo & "").Trim <> "" Then
        'Se c'è un valore di defult configurato
        If (ConfigPAgg.ValorDefault & "").Trim <> "" Then
          'ritorno la stringa configurata.
          Result = (ConfigPAgg.ValorDefault & "").Trim
        Else
          'Altrimenti cerco se sono stati dati dei valori di default
          If DefaultxTipoCampo IsNot Nothing Then
            'Se sono stati dati dei valori li ritorno
            Result = DefaultxTipoCampo
          Else
            'Se non sono stati dati dei valori, cerco i valori standard in base al tipo di campo
            Select Case ConfigPAgg.TipologiaCampo
              ' The Integer 0 becomes "0" once stored in the String result, the same text as for
              ' Booleano, Data and Numero. A TipologiaCampo named in no Case leaves Result
              ' unassigned, so Nothing is returned.
              Case TipologiaCampo.Autonumber
                'Se è un autonumber valore = 0
                Result = 0
              Case TipologiaCampo.Booleano, TipologiaCampo.Data, TipologiaCampo.Numero
                'se è un booleano, un numero o una data uso lo zero
                Result = "0"
              Case TipologiaCampo.Stringa, TipologiaCampo.Memo, TipologiaCampo.OLE, TipologiaCampo.OleWEB, TipologiaCampo.Ora
                'Se è una stringa uso la stringa vuota
                Result = ""
            End Select
          End If
        End If
      ElseIf DefaultxTipoCampo IsNot Nothing Then
        'Non ha trovato nessuna configurazione ma ha trovato dei valori di default
        Result = DefaultxTipoCampo
      Else
        'Non ha trovato nessuna configurazione e non sono stati passati valori default
        Result = Nothing
      End If
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Result = Nothing
    End Try
    Return Result
  End Function

#End Region

End Class
