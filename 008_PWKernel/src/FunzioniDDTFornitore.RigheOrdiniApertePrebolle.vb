' Retrieves supplier order rows and pre-delivery-note DDT rows, and marks a supplier DDT as no
' longer invoiceable. Each retrieval builds a SELECT by appending filter clauses to a string and
' fills a DataTable over ODBC. It then turns each row into a detail object by calling
' RecuperaRigaOrdineAcquisto, RecuperaRigaOrdineContoLavoro or the DDT-row helpers, using the same
' connection and transaction. The overloads without a connection open their own from
' Login.DBAziendaString and close it in Finally, while the core overloads run on whatever
' connection and transaction the caller passes. Failures are logged with Utility.LogRecord and
' reported as Nothing or False, never rethrown. Setting a DDT's rows to 'C' makes them drop out of
' RecuperaRighePrebolleAperte, which skips rows whose invoicing progress is 'C'.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan
Imports TelnoVan.Extensions
Imports TelnoVan.TelnoVan.ListaOrdinata
Imports System.IO
Imports System.Xml.Serialization

Partial Public Class FunzioniDDTFornitore

#Region " Funzioni Di Recupero RigheOrdine x Prebollare "

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Recupera Tutte le righe Ordine da Prebollare
  ''' </summary>
  ''' <revisionHistory>
  ''' <revision date="06/10/2011">
  ''' <strong>Emessa il beta-3 della 0.8.1.0</strong>
  ''' </revision>
  ''' </revisionHistory>
  ''' ----------------------------------------------------------------------------- 
  Public Function RecuperaRigheOrdiniFornitoreAperte(ByRef DBdata As OdbcConnection,
                                                     ByRef DBdataTran As OdbcTransaction,
                                                     ByVal Fornitore As String,
                                                     ByVal RecuperaNote As Boolean,
                                                     ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota,
                                                     ByVal FiltroCausale As String,
                                                     ByVal FiltroTipoRiga As String,
                                                     ByVal FiltroProdotto As String,
                                                     ByVal FiltraMagazzino As String,
                                                     ByVal FiltraNumeroOrdine As String,
                                                     ByVal FiltraDataConsegnaRichiesta As String,
                                                     ByVal FiltroDescProdotto As String,
                                                     Optional ByVal OrderBYPersonalizzata As String = "") As ArrayList
    ' Any exception, including the ones thrown below for rows that fail to reload, is caught at
    ' the end, so the caller gets Nothing instead of a partial list.
    Try
      ' Both loaders are created once and reused for every row of the result, each bound to the
      ' same Login.
      Dim OrdAcq As New FunzioniOrdiniAcquisto(Login)
      Dim OrdTer As New FunzioniOrdiniContoLavoro(Login)
      Dim Ritorno As New ArrayList
      ' Rows whose DITTA is NULL or empty match every company, and only rows whose STATO is NULL
      ' or empty are read.
      Dim SQLOrdini As String = "SELECT * FROM vl_ordfor_rows_aperti WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
      ' Appending "" turns a Nothing supplier into a string before validation, so ValidateString
      ' never receives Nothing and the supplier clause is always present.
      SQLOrdini &= " AND CODICEFORNITORE='" & Utility.ValidateString(Fornitore & "", TelnoVan.TelnoVan.MatchType.Stringa_Libera) & "'"
      If FiltroCausale <> "" Then
        SQLOrdini &= " AND CAUSALE='" & Utility.ValidateString(FiltroCausale, TelnoVan.TelnoVan.MatchType.Stringa_Libera) & "'"
      End If
      If FiltroTipoRiga <> "" Then
        ' The row-type filter is inserted as given, so the caller passes an already formatted SQL
        ' list such as 1,2 or quoted codes.
        SQLOrdini &= " AND TIPORIGA IN (" & FiltroTipoRiga & ")"
      End If
      If FiltroProdotto <> "" Then
        ' A non-empty FiltroDescProdotto only switches the mode: the product text is then searched
        ' as a substring of either the code or the description, and the content of
        ' FiltroDescProdotto itself is never used.
        If FiltroDescProdotto <> "" Then
          SQLOrdini &= " AND (PRODOTTO like '%" & Utility.ValidateString(FiltroProdotto, TelnoVan.TelnoVan.MatchType.Stringa_Libera) & "%'"
          SQLOrdini &= " OR DESCPRODOTTO like '%" & Utility.ValidateString(FiltroProdotto, TelnoVan.TelnoVan.MatchType.Stringa_Libera) & "%')"
        Else
          ' Without the description switch, the product code must match exactly.
          SQLOrdini &= " AND PRODOTTO='" & Utility.ValidateString(FiltroProdotto, TelnoVan.TelnoVan.MatchType.Stringa_Libera) & "'"
        End If
      End If

      If FiltraMagazzino <> "" Then
        SQLOrdini &= " AND MAGAZZINO='" & Utility.ValidateString(FiltraMagazzino, TelnoVan.TelnoVan.MatchType.Stringa_Libera) & "'"
      End If

      ' Warehouses in the user's comma-separated MagazziniNonAutorizzati are always excluded; for
      ' "M1,M2" the clause becomes MAGAZZINO NOT IN ('M1','M2'). A Nothing list is treated as
      ' empty and adds no clause.
      If If(Login.MagazziniNonAutorizzati, "").Trim <> "" Then
        SQLOrdini &= " AND MAGAZZINO NOT IN ('" & If(Login.MagazziniNonAutorizzati, "").Trim.Replace(",", "','") & "')"
      End If

      If FiltraNumeroOrdine <> "" Then
        ' The order number is matched as a substring, so "12" also finds orders 112 and 1203.
        SQLOrdini &= " AND NUMEROORDINE LIKE '%" & Utility.ValidateString(FiltraNumeroOrdine, TelnoVan.TelnoVan.MatchType.Stringa_Libera) & "%'"
      End If
      ' The clause is added only when Utility.IsDate accepts the string, and the string is then
      ' inserted without quotes, exactly as written.
      If Utility.IsDate(FiltraDataConsegnaRichiesta) Then
        SQLOrdini &= " AND DATAAPPR<=" & FiltraDataConsegnaRichiesta
      End If

      ' A custom ordering replaces the default DATAAPPR, NUMEROORDINE, RIGAORDINE ordering
      ' entirely.
      If (OrderBYPersonalizzata & "").Trim <> "" Then
        SQLOrdini &= " ORDER BY " & (OrderBYPersonalizzata & "").Trim
        ' The search is case-sensitive. When the custom ordering names NUMEROORDINE or
        ' CHIAVEORDINE, rows of the same order stay in row sequence: "NUMEROORDINE DESC" becomes
        ' ORDER BY NUMEROORDINE DESC, RIGAORDINE ASC.
        If (OrderBYPersonalizzata & "").IndexOf("NUMEROORDINE") <> -1 OrElse (OrderBYPersonalizzata & "").IndexOf("CHIAVEORDINE") <> -1 Then
          SQLOrdini &= ", RIGAORDINE ASC"
        End If
      Else
        SQLOrdini &= " ORDER BY DATAAPPR, NUMEROORDINE ASC, RIGAORDINE ASC"
      End If

      Dim cmd As OdbcCommand
      cmd = New OdbcCommand(SQLOrdini, DBdata)
      ' The command is rebuilt with the transaction only when one is given, so the query can run
      ' on a connection that has a transaction open.
      If DBdataTran IsNot Nothing Then
        cmd = New OdbcCommand(SQLOrdini, DBdata, DBdataTran)
      End If
      Dim ad As New OdbcDataAdapter(cmd)
      Dim dt As New DataTable
      ' Fill reads every matching row before any detail is loaded, so the per-row loaders below
      ' can reuse the same connection without a reader still open on it.
      ad.Fill(dt)
      Dim RowLoop As IEnumerator = dt.Rows.GetEnumerator
      While RowLoop.MoveNext = True
        Dim RigaOrd As New FunzioniDDTFornitore.RigaOrdineFornitore
        ' "A" rows get a detail from RecuperaRigaOrdineAcquisto and "T" rows one from
        ' RecuperaRigaOrdineContoLavoro. A row with any other value is still added, carrying
        ' neither detail object.
        Select Case RowLoop.Current("TIPOORDINEFOR").ToString
          Case "A"
            RigaOrd.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Acquisto
            RigaOrd.ObjRigaOrdAcq = OrdAcq.RecuperaRigaOrdineAcquisto(DBdata, DBdataTran, RowLoop.Current("CHIAVE"), RecuperaNote, ModalitaRecuperaNote)
            ' A reloaded row with Chiave zero or less counts as not found; the exception carries
            ' the view key and turns the whole result into Nothing through the Catch.
            If RigaOrd.ObjRigaOrdAcq.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineAcquisto_" & RowLoop.Current("CHIAVE"))
          Case "T"
            RigaOrd.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ContoLavoro
            RigaOrd.ObjRigaOrdTer = OrdTer.RecuperaRigaOrdineContoLavoro(DBdata, DBdataTran, RowLoop.Current("CHIAVE"), False, RecuperaNote, ModalitaRecuperaNote)
            If RigaOrd.ObjRigaOrdTer.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineContoLavoro_" & RowLoop.Current("CHIAVE"))
        End Select
        Ritorno.Add(RigaOrd)
      End While

      Return Ritorno
    Catch ex As Exception
      ' Nothing, not an empty list, signals failure; an empty list means the query ran and matched
      ' no rows.
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' Opens its own connection with no transaction, delegates to the core overload and closes the
  ''' connection in Finally as well as on the normal path.
  ''' </summary>
  Public Function RecuperaRigheOrdiniFornitoreNoFatt(ByVal Fornitore As String,
                                                     ByVal RecuperaNote As Boolean,
                                                     ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota,
                                                     ByVal FiltroCausale As String,
                                                     ByVal FiltroTipoRiga As String,
                                                     ByVal FiltroProdotto As String,
                                                     ByVal FiltraMagazzino As String,
                                                     ByVal FiltraChiaveOrdine As Integer,
                                                     ByVal FiltraDataOrdineDa As Integer,
                                                     ByVal FiltraDataOrdineA As Integer,
                                                     ByVal EscludiChiaviOrdAcq As String,
                                                     ByVal EscludiChiaviOrdTer As String,
                                                     ByVal ModPag As String,
                                                     ByVal TipoCausale As FunzioniAnagrafiche.TipoCausaleAcquisto,
                                                     Optional ByVal CercaRiferimenti As String = "") As ArrayList
    Dim Conn As New OdbcConnection
    Try
      Conn.ConnectionString = Login.DBAziendaString
      Conn.Open()
      Dim Ritorno As ArrayList
      Dim DBDataTran As OdbcTransaction = Nothing
      Ritorno = RecuperaRigheOrdiniFornitoreNoFatt(Conn, DBDataTran, Fornitore, RecuperaNote, ModalitaRecuperaNote, FiltroCausale, FiltroTipoRiga, FiltroProdotto, FiltraMagazzino, FiltraChiaveOrdine, FiltraDataOrdineDa, FiltraDataOrdineA, EscludiChiaviOrdAcq, EscludiChiaviOrdTer, ModPag, TipoCausale, CercaRiferimenti)
      Conn.Close()
      Return Ritorno
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If Conn.State <> ConnectionState.Closed Then Conn.Close()
    End Try
  End Function
  ''' <summary>
  ''' Passes Nothing as the transaction, so the query runs on the caller's open connection outside
  ''' any transaction.
  ''' </summary>
  Public Function RecuperaRigheOrdiniFornitoreNoFatt(ByRef DBdata As OdbcConnection,
                                                     ByVal Fornitore As String,
                                                     ByVal RecuperaNote As Boolean,
                                                     ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota,
                                                     ByVal FiltroCausale As String,
                                                     ByVal FiltroTipoRiga As String,
                                                     ByVal FiltroProdotto As String,
                                                     ByVal FiltraMagazzino As String,
                                                     ByVal FiltraChiaveOrdine As Integer,
                                                     ByVal FiltraDataOrdineDa As Integer,
                                                     ByVal FiltraDataOrdineA As Integer,
                                                     ByVal EscludiChiaviOrdAcq As String,
                                                     ByVal EscludiChiaviOrdTer As String,
                                                     ByVal ModPag As String,
                                                     ByVal TipoCausale As FunzioniAnagrafiche.TipoCausaleAcquisto,
                                                     Optional ByVal CercaRiferimenti As String = "") As ArrayList
    Try
      Dim Ritorno As ArrayList = RecuperaRigheOrdiniFornitoreNoFatt(DBdata, Nothing, Fornitore, RecuperaNote, ModalitaRecuperaNote, FiltroCausale, FiltroTipoRiga, FiltroProdotto, FiltraMagazzino, FiltraChiaveOrdine, FiltraDataOrdineDa, FiltraDataOrdineA, EscludiChiaviOrdAcq, EscludiChiaviOrdTer, ModPag, TipoCausale, CercaRiferimenti)
      Return Ritorno
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' Builds one SQL template and runs it twice, first on vl_ordacq and then on vl_ordter, so
  ''' Acquisto rows always come before ContoLavoro rows. Each half is ordered by confirmed and then
  ''' requested delivery date, but the combined list is not re-sorted.
  ''' </summary>
  Public Function RecuperaRigheOrdiniFornitoreNoFatt(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                     ByVal Fornitore As String,
                                                     ByVal RecuperaNote As Boolean,
                                                     ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota,
                                                     ByVal FiltroCausale As String,
                                                     ByVal FiltroTipoRiga As String,
                                                     ByVal FiltroProdotto As String,
                                                     ByVal FiltraMagazzino As String,
                                                     ByVal FiltraChiaveOrdine As Integer,
                                                     ByVal FiltraDataOrdineDa As Integer,
                                                     ByVal FiltraDataOrdineA As Integer,
                                                     ByVal EscludiChiaviOrdAcq As String,
                                                     ByVal EscludiChiaviOrdTer As String,
                                                     ByVal ModPag As String,
                                                     ByVal TipoCausale As FunzioniAnagrafiche.TipoCausaleAcquisto,
                                                     Optional ByVal CercaRiferimenti As String = "") As ArrayList
    Try
      Dim OrdAcq As New FunzioniOrdiniAcquisto(Login)
      Dim OrdTer As New FunzioniOrdiniContoLavoro(Login)
      Dim CFor As New FunzioniAnagrafiche(Login)
      Dim CFat As New FunzioniFattureFornitore(Login)
      Dim Ritorno As New ArrayList
      ' This first instance is only a placeholder; each loop iteration assigns a fresh object, so
      ' no entry in the result is shared.
      Dim RigaOrdFor As New RigaOrdineFornitore
      Dim StringaSQL As String
      ' {0} is later replaced by the view name and {1} by the key-exclusion clause through
      ' String.Format, so any literal brace in the appended text must be doubled first.
      StringaSQL = "SELECT * FROM {0} WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
      StringaSQL &= " AND CODICEFORNITORE='" & Utility.ValidateString(Fornitore & "", TelnoVan.TelnoVan.MatchType.Stringa_Libera) & "'"
      ' Rows whose invoicing progress is 'C' are skipped; under SQL comparison rules, a NULL in
      ' that column also fails this test.
      StringaSQL &= " AND AVANZAMETOFATTURAZIONE<>'C'"
      'Filtro per causale
      If FiltroCausale <> "" Then
        StringaSQL &= " AND CAUSALE='" & Utility.ValidateString(FiltroCausale, TelnoVan.TelnoVan.MatchType.Stringa_Libera) & "'"
      End If
      ' Nessuno means no type restriction. Otherwise the comma list of causali for the type is
      ' turned into a quoted IN list, so "C1,C2" gives CAUSALE IN ('C1','C2').
      If TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.Nessuno Then
        StringaSQL &= " AND CAUSALE IN ('" & CFor.RecuperaCausaliAcquistoDaTipo(TipoCausale).Replace(",", "','") & "')"
      End If
      ' This clause is always added, joined by AND, so a row's causale must also be in the
      ' invoiceable list on top of any type or single-causale filter above.
      StringaSQL &= " AND CAUSALE IN ('" & CFat.RecuperaCausaliAcquistoFatturabili(DBdata).Replace(",", "','") & "')"
      'Filtro per tipo riga
      If FiltroTipoRiga <> "" Then
        StringaSQL &= " AND TIPORIGA IN (" & FiltroTipoRiga & ")"
      End If
      'Filtro per prodotto
      If FiltroProdotto <> "" Then
        StringaSQL &= " AND CODICEPRODOTTO='" & Utility.ValidateString(FiltroProdotto, TelnoVan.TelnoVan.MatchType.Stringa_Libera) & "'"
      End If
      If FiltraMagazzino <> "" Then
        StringaSQL &= " AND MAGAZZINO='" & Utility.ValidateString(FiltraMagazzino, TelnoVan.TelnoVan.MatchType.Stringa_Libera) & "'"
      End If
      'Filtro per Ordine
      If FiltraChiaveOrdine <> 0 Then
        ' Zero means no order filter; any other value is compared as a number with CHIAVEORDINE.
        StringaSQL &= " AND CHIAVEORDINE = " & FiltraChiaveOrdine
      End If
      If CercaRiferimenti <> "" Then
        ' Braces are doubled after validation so String.Format turns them back into single ones. A
        ' search for A{1} is written as A{{1}} and reaches the query as A{1} instead of being read
        ' as a format placeholder.
        StringaSQL &= " AND RIFERIMENTI LIKE '%" & Utility.ValidateString(CercaRiferimenti, TelnoVan.TelnoVan.MatchType.Stringa_Libera).Replace("{", "{{").Replace("}", "}}") & "%'"
      End If
      ' Both bounds are inclusive and independent, so either may be given alone; a value
      ' Utility.IsDate rejects adds no clause.
      If Utility.IsDate(FiltraDataOrdineDa) Then
        StringaSQL &= " AND DATAORDINE>=" & FiltraDataOrdineDa
      End If
      If Utility.IsDate(FiltraDataOrdineA) Then
        StringaSQL &= " AND DATAORDINE<=" & FiltraDataOrdineA
      End If
      If (ModPag & "").Trim <> "" Then
        ' The payment mode does not go through ValidateString: single quotes are doubled for the
        ' SQL literal and braces for String.Format.
        StringaSQL &= " AND MODALITAPAGAMENTO='" & (ModPag & "").Trim.Replace("'", "''").Replace("{", "{{").Replace("}", "}}") & "'"
      End If

      Dim SQLAcq, SQLTer As String

      ' The {1} slot comes before ORDER BY, so the exclusion clause joins the WHERE conditions.
      StringaSQL &= "{1} ORDER BY DATACONSEGNACONFERMATA, DATACONSEGNARICHIESTA"

      ' EscludiChiaviOrdAcq is a comma list of keys inserted as written: "10,12" becomes AND
      ' CHIAVE NOT IN (10,12), and an empty string leaves the slot empty.
      SQLAcq = String.Format(StringaSQL, "vl_ordacq", If(EscludiChiaviOrdAcq <> "", " AND CHIAVE NOT IN (" & EscludiChiaviOrdAcq & ")", ""))
      ' The three-argument constructor is used even when DBdataTran is Nothing, which the
      ' overloads above pass.
      Dim ad As New OdbcDataAdapter(New OdbcCommand(SQLAcq, DBdata, DBdataTran))
      Dim dt As New DataTable
      ad.Fill(dt)
      For Each Dr As System.Data.DataRow In dt.Rows
        RigaOrdFor = New FunzioniDDTFornitore.RigaOrdineFornitore With {
          .TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Acquisto
        }
        ' Each view key is reloaded through RecuperaRigaOrdineAcquisto; a result with Chiave zero
        ' or less aborts the whole call with Nothing.
        RigaOrdFor.ObjRigaOrdAcq = OrdAcq.RecuperaRigaOrdineAcquisto(DBdata, DBdataTran, Dr("CHIAVE"), RecuperaNote, ModalitaRecuperaNote)
        If RigaOrdFor.ObjRigaOrdAcq.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineAcquisto_" & Dr("CHIAVE"))
        Ritorno.Add(RigaOrdFor)
      Next

      ' The same template is reused for the second view, and the ContoLavoro exclusion list is
      ' applied only here.
      SQLTer = String.Format(StringaSQL, "vl_ordter", If(EscludiChiaviOrdTer <> "", " AND CHIAVE NOT IN (" & EscludiChiaviOrdTer & ")", ""))
      ad = New OdbcDataAdapter(New OdbcCommand(SQLTer, DBdata, DBdataTran))
      dt = New DataTable
      ad.Fill(dt)
      For Each DR As System.Data.DataRow In dt.Rows
        RigaOrdFor = New FunzioniDDTFornitore.RigaOrdineFornitore With {
          .TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ContoLavoro
        }
        RigaOrdFor.ObjRigaOrdTer = OrdTer.RecuperaRigaOrdineContoLavoro(DBdata, DBdataTran, DR("CHIAVE"), False, RecuperaNote, ModalitaRecuperaNote)
        If RigaOrdFor.ObjRigaOrdTer.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineContoLavoro_" & DR("CHIAVE"))
        Ritorno.Add(RigaOrdFor)
      Next
      Return Ritorno
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Opens its own connection with no transaction, delegates to the core overload and closes the
  ''' connection in Finally.
  ''' </summary>
  Public Function RecuperaRighePrebolleAperte(ByVal Fornitore As String,
                                              ByVal RecuperaNote As Boolean,
                                              ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota,
                                              ByVal FiltroCausale As String,
                                              ByVal FiltroTipoRiga As String,
                                              ByVal FiltroProdotto As String,
                                              ByVal FiltraMagazzino As String,
                                              ByVal FiltraNumeroOrdine As String,
                                              ByVal FiltraDataConsegnaRichiesta As String,
                                              ByVal FiltroDescProdotto As String,
                                              Optional ByVal OrderBYPersonalizzata As String = "") As List(Of RigaDDT)
    Dim Conn As New OdbcConnection
    Try
      Conn.ConnectionString = Login.DBAziendaString
      Conn.Open()
      Dim Ritorno As List(Of RigaDDT)
      Dim DBdataTran As OdbcTransaction = Nothing
      Ritorno = RecuperaRighePrebolleAperte(Conn, DBdataTran, Fornitore, RecuperaNote, ModalitaRecuperaNote, FiltroCausale, FiltroTipoRiga, FiltroProdotto, FiltraMagazzino, FiltraNumeroOrdine, FiltraDataConsegnaRichiesta, FiltroDescProdotto, OrderBYPersonalizzata)
      Conn.Close()
      Return Ritorno
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If Conn.State <> ConnectionState.Closed Then Conn.Close()
    End Try
  End Function
  ''' <summary>
  ''' Runs on the caller's open connection with no transaction.
  ''' </summary>
  Public Function RecuperaRighePrebolleAperte(ByRef DBdata As OdbcConnection,
                                     ByVal Fornitore As String,
                                     ByVal RecuperaNote As Boolean,
                                     ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota,
                                     ByVal FiltroCausale As String,
                                     ByVal FiltroTipoRiga As String,
                                     ByVal FiltroProdotto As String,
                                     ByVal FiltraMagazzino As String,
                                     ByVal FiltraNumeroOrdine As String,
                                     ByVal FiltraDataConsegnaRichiesta As String,
                                     ByVal FiltroDescProdotto As String,
                                     Optional ByVal OrderBYPersonalizzata As String = "") As List(Of RigaDDT)
    Try
      Dim Ritorno As List(Of RigaDDT)
      Ritorno = RecuperaRighePrebolleAperte(DBdata, Nothing, Fornitore, RecuperaNote, ModalitaRecuperaNote, FiltroCausale, FiltroTipoRiga, FiltroProdotto, FiltraMagazzino, FiltraNumeroOrdine, FiltraDataConsegnaRichiesta, FiltroDescProdotto, OrderBYPersonalizzata)
      Return Ritorno
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' Reads DDT rows rather than order rows. It takes rows of dt_ddtfor_rows whose causale is of
  ''' type Prebolla and whose invoicing progress is not 'C', and returns one RigaDDT per row,
  ''' ordered by DDT key.
  ''' </summary>
  Public Function RecuperaRighePrebolleAperte(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Fornitore As String,
                                     ByVal RecuperaNote As Boolean,
                                     ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota,
                                     ByVal FiltroCausale As String,
                                     ByVal FiltroTipoRiga As String,
                                     ByVal FiltroProdotto As String,
                                     ByVal FiltraMagazzino As String,
                                     ByVal FiltraNumeroOrdine As String,
                                     ByVal FiltraDataConsegnaRichiesta As String,
                                     ByVal FiltroDescProdotto As String,
                                     Optional ByVal OrderBYPersonalizzata As String = "") As List(Of RigaDDT)
    Try
      Dim CFor As New FunzioniAnagrafiche(Login)
      Dim SQLDDT As String = "SELECT * FROM dt_ddtfor_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
      SQLDDT &= " AND CODICEFORNITORE='" & Utility.ValidateString(Fornitore & "", TelnoVan.TelnoVan.MatchType.Stringa_Libera) & "'"
      SQLDDT &= " AND AVANZAMETOFATTURAZIONE<>'C'"
      ' The Prebolla causali come back as a comma list and are expanded into a quoted IN list, as
      ' in the other queries.
      SQLDDT &= " AND CAUSALE IN ('" & CFor.RecuperaCausaliAcquistoDaTipo(FunzioniAnagrafiche.TipoCausaleAcquisto.Prebolla).Replace(",", "','") & "')"
      If FiltroTipoRiga <> "" Then
        SQLDDT &= " AND TIPORIGA IN (" & FiltroTipoRiga & ")"
      End If
      If FiltroProdotto <> "" Then
        If FiltroDescProdotto <> "" Then
          SQLDDT &= " AND (PRODOTTO LIKE '%" & Utility.ValidateString(FiltroProdotto, TelnoVan.TelnoVan.MatchType.Stringa_Libera) & "%'"
          SQLDDT &= " OR DESCPRODOTTO LIKE '%" & Utility.ValidateString(FiltroProdotto, TelnoVan.TelnoVan.MatchType.Stringa_Libera) & "%')"
        Else
          SQLDDT &= " AND PRODOTTO='" & Utility.ValidateString(FiltroProdotto, TelnoVan.TelnoVan.MatchType.Stringa_Libera) & "'"
        End If
      End If
      If FiltraMagazzino <> "" Then
        ' On DDT rows the warehouse filter uses MAGAZZINODESTINAZIONE, while in the subquery below
        ' it uses the order row's MAGAZZINO.
        SQLDDT &= " AND MAGAZZINODESTINAZIONE='" & Utility.ValidateString(FiltraMagazzino, TelnoVan.TelnoVan.MatchType.Stringa_Libera) & "'"
      End If
      ' Order number and requested date are checked on order rows, not on DDT rows. When either is
      ' given, the DDT rows are limited to those whose CHIAVERIGAORDINE appears in a subquery on
      ' dt_ordter_rows, where the type, product and warehouse filters are repeated.
      If FiltraNumeroOrdine.IsNotEmpty OrElse Utility.IsDate(FiltraDataConsegnaRichiesta) Then
        SQLDDT &= " AND CHIAVERIGAORDINE IN ("
        SQLDDT &= " SELECT CHIAVE FROM dt_ordter_rows WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "")
        SQLDDT &= " AND CODICEFORNITORE='" & Utility.ValidateString(Fornitore & "", TelnoVan.TelnoVan.MatchType.Stringa_Libera) & "'"
        If FiltroTipoRiga <> "" Then
          SQLDDT &= " AND TIPORIGA IN (" & FiltroTipoRiga & ")"
        End If
        If FiltroProdotto <> "" Then
          If FiltroDescProdotto <> "" Then
            SQLDDT &= " AND (PRODOTTO LIKE '%" & Utility.ValidateString(FiltroProdotto, TelnoVan.TelnoVan.MatchType.Stringa_Libera) & "%'"
            SQLDDT &= " OR DESCPRODOTTO LIKE '%" & Utility.ValidateString(FiltroProdotto, TelnoVan.TelnoVan.MatchType.Stringa_Libera) & "%')"
          Else
            SQLDDT &= " AND PRODOTTO='" & Utility.ValidateString(FiltroProdotto, TelnoVan.TelnoVan.MatchType.Stringa_Libera) & "'"
          End If
        End If
        If FiltraMagazzino <> "" Then
          SQLDDT &= " AND MAGAZZINO='" & Utility.ValidateString(FiltraMagazzino, TelnoVan.TelnoVan.MatchType.Stringa_Libera) & "'"
        End If
        ' The exclusion of unauthorized warehouses applies only inside this subquery, so it has no
        ' effect when neither order number nor date is given.
        If If(Login.MagazziniNonAutorizzati, "").Trim <> "" Then
          SQLDDT &= " AND MAGAZZINO NOT IN ('" & If(Login.MagazziniNonAutorizzati, "").Trim.Replace(",", "','") & "')"
        End If
        If FiltraNumeroOrdine <> "" Then
          SQLDDT &= " AND NUMEROORDINE LIKE '%" & Utility.ValidateString(FiltraNumeroOrdine, TelnoVan.TelnoVan.MatchType.Stringa_Libera) & "%'"
        End If
        If Utility.IsDate(FiltraDataConsegnaRichiesta) Then
          SQLDDT &= " AND DATAAPPR<=" & FiltraDataConsegnaRichiesta
        End If
        ' Closes the IN subquery opened above.
        SQLDDT &= " )"
      End If
      SQLDDT &= "ORDER BY CHIAVEDDT ASC"
      Dim cmd As New OdbcCommand(SQLDDT, DBdata, DBdataTran)
      Dim ad As New OdbcDataAdapter(cmd)
      Dim dt As New DataTable
      ad.Fill(dt)
      Dim RowLoop As IEnumerator(Of DataRow) = dt.Rows.GetEnumerator
      Dim RigheDDT As New List(Of RigaDDT)
      While RowLoop.MoveNext = True
        Dim Note As ArrayList = Nothing
        ' Notes are loaded with one extra call per row, and only when requested; otherwise Nothing
        ' is passed on.
        If RecuperaNote Then
          Note = PrelevaNoteRigaDDT(DBdata, DBdataTran, RowLoop.Current("CHIAVE"), ModalitaRecuperaNote)
        End If
        ' RiempiStrutturaRigaDDT receives the enumerator positioned on the current row, so it is
        ' called before the next MoveNext advances it.
        RigheDDT.Add(RiempiStrutturaRigaDDT(RowLoop, Note))
      End While
      Return RigheDDT
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

#End Region

#Region " Funzioni di rendi NON fatturabile DDT "

	''' <summary>
	''' Rende Non Fatturabile il DDT e tutte le sue righe.
	''' Effettua il commit della transazione al suo inteerno.
	''' </summary>
	Public Function RendiNonFatturabileDDT(ChiaveDDT As Integer) As Boolean
		' Owns the transaction: it begins it, lets the inner overload run both updates and commits
		' only if that reports success, so the head and its rows change together or not at all.
		Dim DBData As New OdbcConnection
		Dim DBDataTran As OdbcTransaction = Nothing
		Try
			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()
			DBDataTran = DBData.BeginTransaction

			' The inner overload reports failure by returning False rather than by throwing, so
			' this throw is what routes a failure to the Rollback in the Catch.
			If Not RendiNonFatturabileDDT(DBData, DBDataTran, ChiaveDDT) Then
				Throw New Exception("er_RendiNonFatturabileDDT")
			End If

			DBDataTran.Commit()
			DBData.Close()
			Return True
		Catch ex As Exception
			' DBDataTran is still Nothing if opening the connection or starting the transaction
			' failed, and then there is nothing to roll back.
			If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return False
		Finally
			If DBData.State <> ConnectionState.Closed Then DBData.Close()
		End Try
	End Function

	''' <summary>
	''' Rende Non Fatturabile il DDT e tutte sue righe
	''' </summary>
	Public Function RendiNonFatturabileDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveDDT As Integer) As Boolean
		' Neither commits nor rolls back; the owner of DBdataTran decides. On a False return, a
		' head update that already ran stays pending in that transaction.
		Try
			Dim Statement As String
			Statement = "UPDATE dt_ddtfor_head"
			' PWDATA, PWUTENTE and PWPROGRAMMA are stamped with the current time, user and program
			' on the head only; the row update below leaves them unchanged.
			Statement &= " SET PWDATA=CURRENT_TIMESTAMP,"
			Statement &= " PWUTENTE='" & Login.Utente & "',"
			Statement &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
			Statement &= " AVANZAMENTOFATTURAZIONE='C',"
			Statement &= " NONFATTFORZATO=" & 1
			Statement &= " WHERE CHIAVE=" & ChiaveDDT
			Dim cmd As New OdbcCommand(Statement, DBdata, DBdataTran)
			' Exactly one head row must change; an unknown ChiaveDDT updates none and makes the
			' method return False.
			If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_RendiNonFatturabileDDT")

			Statement = "UPDATE dt_ddtfor_rows"
			' RecuperaRighePrebolleAperte filters dt_ddtfor_rows on AVANZAMETOFATTURAZIONE<>'C',
			' so once this is committed the DDT's rows drop out of that list.
			Statement &= " SET AVANZAMETOFATTURAZIONE='C'"
			Statement &= " WHERE CHIAVEDDT=" & ChiaveDDT
			cmd = New OdbcCommand(Statement, DBdata, DBdataTran)
			' The row count is not checked, so a DDT with no rows still succeeds.
			cmd.ExecuteNonQuery()

			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function

#End Region

End Class
