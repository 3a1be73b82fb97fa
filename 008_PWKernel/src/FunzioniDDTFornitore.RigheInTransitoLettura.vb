' Reads lines of supplier delivery notes in transit from table dt_ddtfor_tran over ODBC and turns
' each data row into a RigaDDTInTransito. The public overloads come in layers. One opens and
' closes its own connection from Login.DBAziendaString, one uses a connection the caller already
' opened, and the shorter ones delegate to the overload that also takes an optional transaction.
' Every fetched row goes through RiempiStrutturaRigaDDTInTransito, which copies columns and maps
' code letters to enums. When asked, it also attaches notes read per row by
' PrelevaNoteRigaInTransito on the same connection and transaction. Failures are logged through
' Utility.LogRecord and the methods return Nothing instead of throwing.
Imports System.Data.Odbc
Imports System.IO
Imports System.Math

Partial Public Class FunzioniDDTFornitore

#Region "Gestione In transito"
  ''' <summary>
  ''' Reads from RigheDati.Current, so the caller must already have advanced the enumerator with
  ''' MoveNext onto a DataRow of dt_ddtfor_tran. Any failed column read, cast or parse inside aborts
  ''' the whole row, which is logged and returned as Nothing rather than as a partly filled
  ''' structure.
  ''' </summary>
  Private Function RiempiStrutturaRigaDDTInTransito(ByVal RigheDati As IEnumerator, ByVal ArrayNote As ArrayList) As RigaDDTInTransito
    Try

      Dim RigaDDTInTransito As New RigaDDTInTransito

      RigaDDTInTransito.Chiave = RigheDati.Current("CHIAVE")
      RigaDDTInTransito.NumeroDDT = RigheDati.Current("NUMERODDT")
      RigaDDTInTransito.DataDDT = RigheDati.Current("DATADDT")
      RigaDDTInTransito.Fornitore = RigheDati.Current("CODICEFORNITORE")
      RigaDDTInTransito.Causale = RigheDati.Current("CAUSALE")
      RigaDDTInTransito.MagazzinoOrigine = RigheDati.Current("MAGAZZINOORIGINE")
      RigaDDTInTransito.MagazzinoDestinazione = RigheDati.Current("MAGAZZINODESTINAZIONE")
      RigaDDTInTransito.Prodotto = RigheDati.Current("PRODOTTO")
      RigaDDTInTransito.UnitaMisura = RigheDati.Current("UM")
      RigaDDTInTransito.Quantita = RigheDati.Current("QUANTITA")
      RigaDDTInTransito.Prezzo = RigheDati.Current("PREZZO")
      RigaDDTInTransito.Valuta = RigheDati.Current("VALUTA")
      RigaDDTInTransito.DataCreazione = RigheDati.Current("DATACREAZIONE")

      RigaDDTInTransito.ChiaveOrdine = RigheDati.Current("CHIAVEORDINE")
      ' Appending "" turns a database null into an empty string, so a null TIPOORDINE maps to
      ' Nessuno; trimming and uppercasing let " a" match "A". A code outside "", "A" and "C"
      ' leaves TipoOrdine at the structure's default.
      Dim TipoOrdine As String = ((RigheDati.Current("TIPOORDINE")) & "").ToString.Trim.ToUpper
      Select Case TipoOrdine
        Case ""
          RigaDDTInTransito.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Nessuno
        Case "A"
          RigaDDTInTransito.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Acquisto
        Case "C"
          RigaDDTInTransito.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Cliente
      End Select
      RigaDDTInTransito.ChiaveRigaOrdine = RigheDati.Current("CHIAVERIGAORDINE")
      ' Defaults to False, and a blank or null column is skipped before Boolean.Parse. Parse
      ' accepts only true/false text, so a value like "1" throws and the row comes back as
      ' Nothing.
      RigaDDTInTransito.SaldaRigaOrdine = False
      If (RigheDati.Current("SALDARIGAORDINE") & "").trim <> "" Then
        If Boolean.Parse(RigheDati.Current("SALDARIGAORDINE") & "") Then RigaDDTInTransito.SaldaRigaOrdine = True
      End If

      RigaDDTInTransito.CodiceCommessa = RigheDati.Current("CODICECOMMESSA")
      RigaDDTInTransito.CodiceLotto = RigheDati.Current("CODICELOTTO")
      RigaDDTInTransito.DataLotto = RigheDati.Current("DATALOTTO")
      RigaDDTInTransito.LottoFittizio = False
      ' Same blank guard as SaldaRigaOrdine, but here the parsed value is assigned directly, so
      ' "False" explicitly sets False.
      If (RigheDati.Current("LOTTOFITTIZIO") & "").trim <> "" Then
        RigaDDTInTransito.LottoFittizio = Boolean.Parse(RigheDati.Current("LOTTOFITTIZIO") & "")
      End If
      RigaDDTInTransito.DataScadenzaLotto = RigheDati.Current("DATASCADENZALOTTO")
      RigaDDTInTransito.ChiaveLotto = RigheDati.Current("CHIAVELOTTO")
      ' Unlike TIPOORDINE, the code is compared as stored, with no trimming or case folding. A
      ' letter outside P, A, T, N, X, C leaves TipoLotto at its default.
      Select Case (RigheDati.Current("TIPOLOTTO"))
        Case "P"
          RigaDDTInTransito.TipoLotto = FunzioniControlloQualita.TipoLotto.Produzione
        Case "A"
          RigaDDTInTransito.TipoLotto = FunzioniControlloQualita.TipoLotto.Acquisto
        Case "T"
          RigaDDTInTransito.TipoLotto = FunzioniControlloQualita.TipoLotto.ContoLavoro
        Case "N"
          RigaDDTInTransito.TipoLotto = FunzioniControlloQualita.TipoLotto.NessunOrdine
        Case "X"
          RigaDDTInTransito.TipoLotto = FunzioniControlloQualita.TipoLotto.Fittizio
        Case "C"
          RigaDDTInTransito.TipoLotto = FunzioniControlloQualita.TipoLotto.RicevutoDaCliente
      End Select

      ' Clone gives the structure its own ArrayList, so later Add or Remove on the caller's list
      ' does not change ListaNote; the note objects themselves are shared. With no notes
      ' requested, ListaNote is left untouched.
      If ArrayNote IsNot Nothing Then
        RigaDDTInTransito.ListaNote = CType(ArrayNote.Clone, ArrayList)
      End If
      RigaDDTInTransito.DescProdotto = RigheDati.Current("DESCPRODOTTO")
      ' Only 5 yields Attrezzaggio; 1 and every other value, including unexpected ones, fall back
      ' to Prodotto.
      Select Case (RigheDati.Current("TIPORIGA"))
        Case 1
          RigaDDTInTransito.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto
        Case 5
          RigaDDTInTransito.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Attrezzaggio
        Case Else
          RigaDDTInTransito.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto
      End Select
      RigaDDTInTransito.VoceDiCosto = RigheDati.Current("VOCEDICOSTO")
      RigaDDTInTransito.CentroDiCosto = RigheDati.Current("CENTRODICOSTO")
      RigaDDTInTransito.Kkit = RigheDati.Current("KKIT")
      RigaDDTInTransito.DataConsegnaRichiesta = RigheDati.Current("DATACONSEGNARICHIESTA")
      RigaDDTInTransito.DataConsegnaConfermata = RigheDati.Current("DATACONSEGNACONFERMATA")
      RigaDDTInTransito.DataAPPR = RigheDati.Current("DATAAPPR")
      RigaDDTInTransito.ComportamentoCausale = RigheDati.Current("COMPORTAMENTOCAUSALE")
      RigaDDTInTransito.ChiaveStazione = RigheDati.Current("CHIAVESTAZIONE")
      RigaDDTInTransito.CreaComponenteInCommessa = RigheDati.Current("CREACOMPONENTEINCOMMESSA")
      RigaDDTInTransito.ChiavePrebolla = RigheDati.Current("CHIAVEPREBOLLA")
      RigaDDTInTransito.ChiaveRigaPrebolla = RigheDati.Current("CHIAVERIGAPREBOLLA")
      Return RigaDDTInTransito
    Catch ex As System.Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Opens a private connection for a single lookup and passes Nothing as the transaction. The
  ''' Finally block closes the connection when an exception skipped the normal Close.
  ''' </summary>
  Public Function RecuperaRigaDDTFornitoreInTransito(ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaDDTInTransito
    Dim DBdata As New OdbcConnection

    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim Riga As RigaDDTInTransito = RecuperaRigaDDTFornitoreInTransito(DBdata, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)
      DBdata.Close()
      Return Riga
    Catch ex As System.Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing

    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try

  End Function
  ''' <summary>
  ''' Uses the caller's already opened connection without a transaction and leaves it open for the
  ''' caller to close.
  ''' </summary>
  Public Function RecuperaRigaDDTFornitoreInTransito(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaDDTInTransito
    Try
      Return RecuperaRigaDDTFornitoreInTransito(DBdata, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)
    Catch ex As System.Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' Core single-row lookup. It filters on the current company and the integer key, and runs inside
  ''' DBdataTran when one is given, so it can see uncommitted rows of that transaction.
  ''' </summary>
  Public Function RecuperaRigaDDTFornitoreInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaDDTInTransito
    Try

      ' Starts as an empty structure, so a key that matches no row returns an empty
      ' RigaDDTInTransito, not Nothing. Callers must check its fields to detect "not found".
      Dim RigaDDTInTransito As New RigaDDTInTransito
      Dim MyCommand As OdbcCommand = Nothing
      Dim MyDataAdapter As OdbcDataAdapter = Nothing

      Dim QUERY_SELECT As String = "SELECT * FROM dt_ddtfor_tran WHERE DITTA='" & Login.Azienda & "' AND CHIAVE=" & Chiave

      If DBdataTran Is Nothing Then
        MyCommand = New OdbcCommand(QUERY_SELECT, DBdata)
      Else
        MyCommand = New OdbcCommand(QUERY_SELECT, DBdata, DBdataTran)
      End If

      MyDataAdapter = New OdbcDataAdapter(MyCommand)
      Dim TabellaDati As New DataTable
      MyDataAdapter.Fill(TabellaDati)

      ' Each matching row overwrites the previous result, so if the key matched more than once
      ' only the last row read is returned. If filling that row fails, the result becomes Nothing.
      Dim RigheDati As IEnumerator = TabellaDati.Rows.GetEnumerator
      While RigheDati.MoveNext
        Dim ArrayNote As ArrayList = Nothing
        ' Notes are fetched with the same connection and transaction as the main query, one extra
        ' query per row, and only when RecuperaNote is True.
        If RecuperaNote Then ArrayNote = PrelevaNoteRigaInTransito(DBdata, DBdataTran, RigheDati.Current("CHIAVE"))
        RigaDDTInTransito = RiempiStrutturaRigaDDTInTransito(RigheDati, ArrayNote)
      End While

      Return RigaDDTInTransito

    Catch ex As System.Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Opens its own connection, delegates to the transaction-aware overload with Nothing, and closes
  ''' the connection in both the normal and the exception path.
  ''' </summary>
  Public Function RecuperaRigheDDTFornitoreInTransito(ByVal NumeroDDT As String, _
                                                      ByVal Fornitore As String, _
                                                      ByVal RecuperaNote As Boolean, _
                                                      ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, _
                                                      Optional ByVal FiltroTipoRiga As String = "", _
                                                      Optional ByVal FiltroProdotto As String = "", _
                                                      Optional ByVal FiltraMagazzino As String = "", _
                                                      Optional ByVal FiltroDescProdotto As String = "", _
                                                      Optional ByVal OrderBYPersonalizzata As String = "") As ArrayList
    Dim DBdata As New OdbcConnection

    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim Riga As ArrayList = RecuperaRigheDDTFornitoreInTransito(DBdata, Nothing, NumeroDDT, Fornitore, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga, FiltroProdotto, FiltraMagazzino, FiltroDescProdotto, OrderBYPersonalizzata)
      DBdata.Close()
      Return Riga

    Catch ex As System.Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing

    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try

  End Function
  ''' <summary>
  ''' Runs on the caller's open connection without a transaction, forwarding every filter unchanged.
  ''' </summary>
  Public Function RecuperaRigheDDTFornitoreInTransito(ByRef DBdata As OdbcConnection, _
                                                      ByVal NumeroDDT As String, _
                                                      ByVal Fornitore As String, _
                                                      ByVal RecuperaNote As Boolean, _
                                                      ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, _
                                                      Optional ByVal FiltroTipoRiga As String = "", _
                                                      Optional ByVal FiltroProdotto As String = "", _
                                                      Optional ByVal FiltraMagazzino As String = "", _
                                                      Optional ByVal FiltroDescProdotto As String = "", _
                                                      Optional ByVal OrderBYPersonalizzata As String = "") As ArrayList
    Try
      Return RecuperaRigheDDTFornitoreInTransito(DBdata, Nothing, NumeroDDT, Fornitore, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga, FiltroProdotto, FiltraMagazzino, FiltroDescProdotto, OrderBYPersonalizzata)

    Catch ex As System.Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' Core list query. It returns all in-transit lines of one delivery note number and supplier,
  ''' optionally narrowed by row type, product, destination warehouse and a custom order. The result
  ''' is an empty ArrayList when nothing matches and Nothing only when an exception was logged.
  ''' </summary>
  Public Function RecuperaRigheDDTFornitoreInTransito(ByRef DBdata As OdbcConnection, _
                                                      ByRef DBdataTran As OdbcTransaction, _
                                                      ByVal NumeroDDT As String, _
                                                      ByVal Fornitore As String, _
                                                      ByVal RecuperaNote As Boolean, _
                                                      ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, _
                                                      Optional ByVal FiltroTipoRiga As String = "", _
                                                      Optional ByVal FiltroProdotto As String = "", _
                                                      Optional ByVal FiltraMagazzino As String = "", _
                                                      Optional ByVal FiltroDescProdotto As String = "", _
                                                      Optional ByVal OrderBYPersonalizzata As String = "") As ArrayList
    Try
      Dim RigheDDTFornitoreInTransito As New ArrayList

      ' SQL CASE that resolves the order number according to TIPOORDINE. 'C' reads dt_ordter_head,
      ' 'A' reads dt_ordacq_head, and any other value gives ''. It is both selected as
      ' NUMEROORDINE and reused in ORDER BY.
      Dim CampoNumeroOrdine As String = "case when TIPOORDINE = 'C' then  "
      CampoNumeroOrdine &= "(select numeroordine from dt_ordter_head where dt_ordter_head.CHIAVE = dt_ddtfor_tran.CHIAVEORDINE) "
      CampoNumeroOrdine &= " when TIPOORDINE = 'A' then"
      CampoNumeroOrdine &= "(select numeroordine from dt_ordacq_head where dt_ordacq_head.CHIAVE = dt_ddtfor_tran.CHIAVEORDINE) "
      CampoNumeroOrdine &= "  else ''"
      CampoNumeroOrdine &= " end"

      ' Companion CASE for the order row number from the matching rows table, with 0 when there is
      ' no order type. The leading Chr(9) is just whitespace inside the SQL.
      Dim CampoRigaOrdine As String = "case when TIPOORDINE = 'C' then"
      CampoRigaOrdine &= Chr(9) & "(select rigaordine from dt_ordter_rows where dt_ordter_rows.CHIAVE = dt_ddtfor_tran.CHIAVERIGAORDINE) "
      CampoRigaOrdine &= " when TIPOORDINE = 'A' then"
      CampoRigaOrdine &= "(select rigaordine from dt_ordacq_rows where dt_ordacq_rows.CHIAVE = dt_ddtfor_tran.CHIAVERIGAORDINE) "
      CampoRigaOrdine &= "  else 0"
      CampoRigaOrdine &= " end"
      Dim QUERY_SELECT As String = "SELECT *, " & CampoNumeroOrdine & " AS NUMEROORDINE, " & CampoRigaOrdine & " AS RIGAORDINE"
      ' Unlike the single-row lookup, this also accepts rows with a null or empty DITTA, and it
      ' keeps only rows whose STATO is null or empty.
      QUERY_SELECT &= " FROM dt_ddtfor_tran WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
      ' The number and supplier go through ValidateString in SqlString mode before being placed
      ' between quotes, and & "" turns Nothing into an empty string.
      QUERY_SELECT &= " AND NUMERODDT='" & Utility.ValidateString(NumeroDDT & "", TelnoVan.TelnoVan.MatchType.SqlString) & "'"
      QUERY_SELECT &= " AND CODICEFORNITORE='" & Utility.ValidateString(Fornitore & "", TelnoVan.TelnoVan.MatchType.SqlString) & "'"
      ' Inserted as written, so it must already be a comma-separated SQL list, e.g. "1,5" to
      ' select product and setup rows.
      If FiltroTipoRiga <> "" Then QUERY_SELECT &= " AND TIPORIGA IN (" & FiltroTipoRiga & ")"
      If FiltroProdotto <> "" Then
        ' The text of FiltroDescProdotto is never used; being non-empty only switches
        ' FiltroProdotto to a substring search on code or description. For example, "AB" matches
        ' product "XABY" or a description containing "AB". Without FiltroProdotto it has no
        ' effect.
        If FiltroDescProdotto <> "" Then
          QUERY_SELECT &= " AND (PRODOTTO like '%" & Utility.ValidateString(FiltroProdotto, TelnoVan.TelnoVan.MatchType.SqlString) & "%'"
          QUERY_SELECT &= " OR DESCPRODOTTO like '%" & Utility.ValidateString(FiltroProdotto, TelnoVan.TelnoVan.MatchType.SqlString) & "%')"
        Else
          QUERY_SELECT &= " AND PRODOTTO='" & Utility.ValidateString(FiltroProdotto, TelnoVan.TelnoVan.MatchType.SqlString) & "'"
        End If
      End If
      ' Restricts to the destination warehouse only; MAGAZZINOORIGINE is not filtered.
      If FiltraMagazzino <> "" Then
        QUERY_SELECT &= " AND MAGAZZINODESTINAZIONE='" & Utility.ValidateString(FiltraMagazzino, TelnoVan.TelnoVan.MatchType.SqlString) & "'"
      End If

      ' The check for NUMEROORDINE or CHIAVEORDINE is case-sensitive. When either is found, each
      ' NUMEROORDINE is replaced by its full CASE expression and the row-number CASE is appended
      ' as the last key. For example, "NUMEROORDINE DESC" becomes "<order CASE> DESC, <row CASE>",
      ' so lines of the same order come out by row number.
      If (OrderBYPersonalizzata & "").Trim <> "" Then
        If (OrderBYPersonalizzata & "").Trim.IndexOf("NUMEROORDINE") <> -1 OrElse
           Not (OrderBYPersonalizzata & "").Trim.IndexOf("CHIAVEORDINE") = -1 Then
          OrderBYPersonalizzata = (OrderBYPersonalizzata & "").Replace("NUMEROORDINE", CampoNumeroOrdine)
          OrderBYPersonalizzata = OrderBYPersonalizzata & ", " & CampoRigaOrdine
        End If
        QUERY_SELECT &= " ORDER BY " & (OrderBYPersonalizzata & "").Trim
      Else
        ' Without a custom order, lines are sorted by DATAAPPR ascending.
        QUERY_SELECT &= " ORDER BY DATAAPPR ASC"
      End If

      ' The command is first built without a transaction and replaced when DBdataTran is given, so
      ' the select runs inside the caller's transaction.
      Dim MyCommand As New OdbcCommand(QUERY_SELECT, DBdata)
      If Not DBdataTran Is Nothing Then MyCommand = New OdbcCommand(QUERY_SELECT, DBdata, DBdataTran)
      Dim MyDataAdapter As New OdbcDataAdapter(MyCommand)
      Dim TabellaDati As New DataTable
      MyDataAdapter.Fill(TabellaDati)

      Dim RigheDati As IEnumerator = TabellaDati.Rows.GetEnumerator
      ' Every fetched row is appended in query order, including Nothing entries for rows whose
      ' filling failed, so callers iterating the list should expect them.
      While RigheDati.MoveNext
        Dim ArrayNote As ArrayList = Nothing
        If RecuperaNote Then ArrayNote = PrelevaNoteRigaInTransito(DBdata, DBdataTran, RigheDati.Current("CHIAVE"))
        RigheDDTFornitoreInTransito.Add(RiempiStrutturaRigaDDTInTransito(RigheDati, ArrayNote))
      End While

      Return RigheDDTFornitoreInTransito

    Catch ex As System.Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Looks up lines from a key list on a private connection, which is closed in Finally if an
  ''' exception left it open. It passes Nothing as the transaction and forwards FiltroTipoRiga
  ''' unchanged.
  ''' </summary>
  Public Function RecuperaRigheDDTFornitoreInTransitoDaListaChiavi(ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
    Dim DBdata As New OdbcConnection

    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim Riga As ArrayList = RecuperaRigheDDTFornitoreInTransitoDaListaChiavi(DBdata, Nothing, ListaChiavi, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
      DBdata.Close()
      Return Riga

    Catch ex As System.Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing

    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try
  End Function
  ''' <summary>
  ''' Uses the caller's open connection without a transaction; the caller stays responsible for
  ''' closing it.
  ''' </summary>
  Public Function RecuperaRigheDDTFornitoreInTransitoDaListaChiavi(ByRef DBdata As OdbcConnection, ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
    Try
      Dim ArrayStruct As ArrayList = RecuperaRigheDDTFornitoreInTransitoDaListaChiavi(DBdata, Nothing, ListaChiavi, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
      Return ArrayStruct

    Catch ex As System.Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function
#End Region

End Class
