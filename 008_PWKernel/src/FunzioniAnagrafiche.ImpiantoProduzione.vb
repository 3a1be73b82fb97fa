' Reads, inserts, updates, cancels and restores production plant rows in the an_prz_impianti table
' over ODBC, building SQL text by concatenation and passing string values through
' Utility.ValidateString. Most operations come as layered overloads. The outer one opens its own
' connection from Login.DBAziendaString, and for writes its own transaction. Read operations also
' have a middle overload that supplies a null transaction, and the innermost overload runs the
' statement on whatever connection and transaction it receives. No overload rethrows: each logs
' through Utility.LogRecord with Login.Utente and returns Nothing or False. Inner write methods
' therefore only report failure, and the outer overloads turn False into an exception to reach
' their rollback.
Imports TelnoVan
Imports System.Xml.Serialization
Imports System.Data.Odbc
Imports System.IO
Imports System.Collections.Specialized

''' <summary>
'''     Partial Class FunzioniAnagrafiche
''' </summary>
Partial Public Class FunzioniAnagrafiche
#Region "Impianti di produzione"

#Region "'Lettura"

  ''' <summary>
  '''   Restituisce la lista degli impianti di produzione
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function RecuperaListaImpiantiDaMagazzino(ByVal CodiceMagazzino As String) As ArrayList 'StrutturaImpianto(array)
    ' The connection is created before Try so that Finally can still close it when Open or the
    ' query throws. A Nothing result means an error; when no row matches, the inner overload
    ' returns an empty list instead.
    Dim DBdata As New OdbcConnection
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()

      ' No transaction is started for a read, and the null value makes the inner overload build
      ' its command without one.
      Dim AppoggioTran As OdbcTransaction = Nothing
      Dim ListaImpiantiProduzione As ArrayList = RecuperaListaImpiantiDaMagazzino(DBdata, AppoggioTran, CodiceMagazzino)
      DBdata.Close()

      Return ListaImpiantiProduzione
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      ' Closes only a connection that is still open, which covers every path that throws after
      ' Open; the success path has already closed it above.
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function

  ''' <summary>
  '''   Restituisce la lista degli impianti di produzione
  ''' </summary>
  ''' <param name="DBdata"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function RecuperaListaImpiantiDaMagazzino(ByRef DBdata As OdbcConnection, ByVal CodiceMagazzino As String) As ArrayList 'StrutturaImpianto(array)
    ' For callers that already hold an open connection but no transaction; the connection is
    ' neither opened nor closed here, so it stays under the caller's control.
    Try
      Return RecuperaListaImpiantiDaMagazzino(DBdata, Nothing, CodiceMagazzino)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  '''   Restituisce la lista degli impianti di produzione
  ''' </summary>
  ''' <param name="DBdata"></param>
  ''' <param name="DBTran"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function RecuperaListaImpiantiDaMagazzino(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal CodiceMagazzino As String) As ArrayList 'StrutturaImpianto(array)
    ' Returns one entry per plant tied to the given warehouse code that belongs to the current
    ' company or to no company. STATO is not filtered, so plants flagged by
    ' AnnullaImpiantoProduzione are included. A null CodiceMagazzino becomes '' and so matches
    ' only rows whose CODMAGA is the empty string.
    Try
      Dim ListaImpianti As New ArrayList
      ' Rows whose DITTA is null or empty are returned for every company, together with those
      ' whose DITTA equals Login.Azienda.
      Dim SQLString As String = "SELECT * FROM an_prz_impianti WHERE (DITTA IS NULL OR DITTA = '' OR DITTA='" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.String) & "')"
      SQLString &= " AND CODMAGA='" & Utility.ValidateString(If(CodiceMagazzino, ""), TelnoVan.TelnoVan.MatchType.String) & "'"

      Dim SQLComm As OdbcCommand
      ' ADO.NET requires a command run on a connection with a pending local transaction to be
      ' enlisted in it, so the transaction is attached whenever the caller passes one.
      If DBTran IsNot Nothing Then
        SQLComm = New OdbcCommand(SQLString, DBdata, DBTran)
      Else
        SQLComm = New OdbcCommand(SQLString, DBdata)
      End If
      Dim SQLDataAdapter As New OdbcDataAdapter(SQLComm)
      Dim TableDati As New DataTable
      ' All matching rows are loaded at once, and each one is handed to
      ' RiempiStrutturaImpiantoProduzione in the order the query returned it.
      SQLDataAdapter.Fill(TableDati)
      For Each DataRow As DataRow In TableDati.Rows
        ListaImpianti.Add(RiempiStrutturaImpiantoProduzione(DataRow))
      Next

      ' An empty list means no plant matched; only the catch below returns Nothing.
      Return ListaImpianti
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  '''   Restituisce la collection Hashtable di impianto.
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function RecuperaHashImpianti(Optional FiltraDitta As Boolean = False) As Hashtable
    ' Same connection handling as the warehouse reader: its own connection, no transaction, closed
    ' in Finally on any failure, and Nothing returned on error.
    Dim DBdata As New OdbcConnection
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()

      Dim AppoggioTran As OdbcTransaction = Nothing
      Dim Hash As Hashtable = RecuperaHashImpianti(DBdata, AppoggioTran, FiltraDitta)
      DBdata.Close()

      Return Hash
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function

  ''' <summary>
  '''   Restituisce la collection Hashtable di impianto.
  ''' </summary>
  ''' <param name="DBdata"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function RecuperaHashImpianti(ByRef DBdata As OdbcConnection, Optional FiltraDitta As Boolean = False) As Hashtable
    ' Connection-only overload; the caller's open connection is reused as is, and FiltraDitta is
    ' passed through unchanged.
    Try
      Return RecuperaHashImpianti(DBdata, Nothing, FiltraDitta)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  '''   Restituisce la collection Hashtable di impianto.
  ''' </summary>
  ''' <param name="DBdata"></param>
  ''' <param name="DBdataTran"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function RecuperaHashImpianti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Optional FiltraDitta As Boolean = False) As Hashtable
    ' Returns the active plants keyed by their CODICE column. Only rows with STATO null or empty
    ' are read, so a plant flagged "A" by AnnullaImpiantoProduzione is left out until
    ' RipristinaImpiantoProduzione clears the flag.
    Try
      Dim ListaImpianti As New Hashtable
      Dim SQLString As String = "SELECT * FROM an_prz_impianti WHERE "

      ' With FiltraDitta True, the company condition ends in AND so that the STATO test below
      ' completes the clause. With False, no company check is made and plants of every company are
      ' returned, giving WHERE  (STATO IS NULL OR STATO = '').
      If (FiltraDitta) Then
        SQLString &= " (DITTA IS NULL OR DITTA ='' OR DITTA ='" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.String) & "') AND "
      End If

      SQLString &= " (STATO IS NULL OR STATO = '')"

      Dim SQLComm As OdbcCommand
      If (DBdataTran Is Nothing) Then
        SQLComm = New OdbcCommand(SQLString, DBdata)
      Else
        SQLComm = New OdbcCommand(SQLString, DBdata, DBdataTran)
      End If
      Dim SQLDataAdapter As New OdbcDataAdapter(SQLComm)
      Dim TableDati As New DataTable
      SQLDataAdapter.Fill(TableDati)
      For Each DataRow As DataRow In TableDati.Rows
        ' Hashtable.Add throws when a key is already present. If two active rows share a CODICE,
        ' which can happen across companies when FiltraDitta is False, the catch logs it and the
        ' whole result is Nothing rather than a partial table.
        ListaImpianti.Add(DataRow.Item("CODICE"), RiempiStrutturaImpiantoProduzione(DataRow))
      Next

      Return ListaImpianti
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function
#End Region

#Region "'Gestione"

  ''' <summary>
  '''   Inserisce un nuovo impianto di produzione
  ''' </summary>
  ''' <param name="Codice"></param>
  ''' <param name="Descrizione"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function InserisciImpiantoProduzione( _
   ByVal Codice As String, ByVal Descrizione As String, ByVal TipoImpianto As TipoImpiantoProduzione, ByVal LineaProduzione As String, ByVal FaseAssegnata As String, ByVal CodicePistola As String, _
   ByVal CostoOrarioMacchina As Decimal, ByVal CostoOrarioManodopera As Decimal, ByVal CostoOrarioAttrezzaggio As Decimal, ByVal SpecificaDipendenti As Boolean, _
   ByVal Controllo As Boolean, ByVal SommaOrdini As Boolean, ByVal PezziOra As Decimal, ByVal NumeroOperai As Decimal, ByVal TolleranzaQuantitaVersamento As Decimal, ByVal NumeroMacchine As Integer, ByVal Reparto As String,
   ByVal CodMagazzino As String, ByVal costoFisso As tipoValCostoProd, ByVal VersAuto As Boolean, ByVal AbilitaMES As Boolean, ByVal AutoQueue As Boolean,
   ByVal PesoMassimo As Decimal, ByVal MinRilevazioneDefault As Decimal, ByVal VersaAZero As Boolean, ByVal Sede As String, ByVal ModalitaVersamento As ModalitaVersamento) As Boolean
    ' The connection and transaction are declared outside Try so that Catch can roll back and
    ' Finally can close. DBdataTran stays Nothing when Open fails, which is why the rollback is
    ' guarded.
    Dim DBdata As New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction

      ' The inner overload logs and returns False instead of throwing, so this check raises an
      ' exception to route the failure into the rollback below.
      If (InserisciImpiantoProduzione(DBdata, DBdataTran, Codice, Descrizione, TipoImpianto, LineaProduzione, FaseAssegnata, CodicePistola, CostoOrarioMacchina, CostoOrarioManodopera, CostoOrarioAttrezzaggio, SpecificaDipendenti, _
                                      Controllo, SommaOrdini, PezziOra, NumeroOperai, TolleranzaQuantitaVersamento, NumeroMacchine, Reparto, CodMagazzino, costoFisso, VersAuto, AbilitaMES, AutoQueue, PesoMassimo, MinRilevazioneDefault, VersaAZero, Sede, ModalitaVersamento) = False) Then
        Throw New Exception("er_InserisciImpiantoProduzione")
      End If

      ' Commit is reached only after the insert reported exactly one affected row.
      DBdataTran.Commit()
      DBdata.Close()
      Return True
    Catch ex As Exception
      If (DBdataTran IsNot Nothing) Then
        DBdataTran.Rollback()
      End If
      Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function

  ''' <summary>
  '''   Inserisce un nuovo impianto di produzione
  ''' </summary>
  ''' <param name="DBdata"></param>
  ''' <param name="DBdataTran"></param>
  ''' <param name="Codice"></param>
  ''' <param name="Descrizione"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function InserisciImpiantoProduzione( _
   ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal TipoImpianto As TipoImpiantoProduzione, ByVal LineaProduzione As String, ByVal FaseAssegnata As String, ByVal CodicePistola As String, _
   ByVal CostoOrarioMacchina As Decimal, ByVal CostoOrarioManodopera As Decimal, ByVal CostoOrarioAttrezzaggio As Decimal, ByVal SpecificaDipendenti As Boolean, _
   ByVal Controllo As Boolean, ByVal SommaOrdini As Boolean, ByVal PezziOra As Decimal, ByVal NumeroOperai As Decimal, ByVal TolleranzaQuantitaVersamento As Decimal, ByVal NumeroMacchine As Integer, ByVal Reparto As String, ByVal CodMagazzino As String,
   ByVal costoFisso As tipoValCostoProd, ByVal VersAuto As Boolean, ByVal AbilitaMES As Boolean, ByVal AutoQueue As Boolean,
   ByVal PesoMassimo As Decimal, ByVal MinRilevazioneDefault As Decimal, ByVal VersaAZero As Boolean, ByVal Sede As String, ByVal ModalitaVersamento As ModalitaVersamento) As Boolean
    ' Writes one new row with its audit columns filled: INUSE 0, USERINUSE and PRGINUSE empty,
    ' PWDATA from the database's CURRENT_TIMESTAMP, PWUTENTE and PWPROGRAMMA from Login. DITTA is
    ' set from Login.Azienda and STATO to '', so the plant starts active for RecuperaHashImpianti.
    ' The VALUES list must follow the column list position by position. No check for an existing
    ' CODICE is made here; ControllaCodiceUnivocoImpiantoProduzione is the check for that.
    Try
      Dim SQLString As String
      SQLString = "INSERT INTO an_prz_impianti (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
      SQLString &= "CODICE,DESCRIZIONE,TIPOIMPIANTO,LINEAPRODUZIONE,FASEASSEGNATA,CODICEPISTOLA,COSTOORARIOMACCHINA,COSTOORARIOMANODOPERA,"
      SQLString &= "COSTOORARIOATTREZZAGGIO,SPECIFICADIPENDENTI,CONTROLLO,SOMMAORDINI,PEZZIORA,NUMEROOPERAI,TOLLERANZAQUANTITAVERSAMENTO,"
      SQLString &= "NUMEROMACCHINE,REPARTO,CODMAGA,COSTOFISSO,VERSAUTO,ABILITAMES,AUTOQUEUE,PESOMASSIMO,MINRILEVAZIONEDEFAULT,VERSAAZERO,SEDE,MODALITAVERSAMENTO)"
      SQLString &= " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Utility.ValidateString(Login.Utente, TelnoVan.TelnoVan.MatchType.String) & "','" & Utility.ValidateString(Login.ApplicazioneDelTab, TelnoVan.TelnoVan.MatchType.String) & "',"
      SQLString &= "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.String) & "','',"
      SQLString &= "'" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.String) & "',"
      SQLString &= "'" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.String) & "',"
      ' The plant type is stored as one letter: 'I' for Interno and 'E' for Esterno.
      Select Case TipoImpianto
        Case TipoImpiantoProduzione.Interno
          SQLString &= "'I',"
        Case TipoImpiantoProduzione.Esterno
          SQLString &= "'E',"
      End Select
      SQLString &= "'" & Utility.ValidateString(If(LineaProduzione, ""), TelnoVan.TelnoVan.MatchType.String) & "',"
      SQLString &= "'" & Utility.ValidateString(If(FaseAssegnata, ""), TelnoVan.TelnoVan.MatchType.String) & "',"
      SQLString &= "'" & Utility.ValidateString(If(CodicePistola, ""), TelnoVan.TelnoVan.MatchType.String) & "',"
      ' Decimals are rounded to 6 places and formatted with the current culture, then any comma is
      ' replaced so that the SQL literal uses a dot. For example, 12.3456789 rounds to 12.345679,
      ' appears as "12,345679" under a comma culture, and is sent as 12.345679.
      SQLString &= Math.Round(CostoOrarioMacchina, 6).ToString.Replace(",", ".") & ","
      SQLString &= Math.Round(CostoOrarioManodopera, 6).ToString.Replace(",", ".") & ","
      SQLString &= Math.Round(CostoOrarioAttrezzaggio, 6).ToString.Replace(",", ".") & ","
      ' These three flags are stored as quoted text, 'true' or 'false', by lower-casing
      ' Boolean.ToString. The later flags go through Utility.Convert_BooleanToInt unquoted, so
      ' each column must keep its own encoding in both insert and update.
      SQLString &= "'" & SpecificaDipendenti.ToString.ToLower & "',"
      SQLString &= "'" & Controllo.ToString.ToLower & "',"
      SQLString &= "'" & SommaOrdini.ToString.ToLower & "',"
      SQLString &= Math.Round(PezziOra, 6).ToString.Replace(",", ".") & ","
      ' The worker count keeps only 2 decimals. Math.Round on a Decimal rounds midpoints to even,
      ' so 2.345 becomes 2.34 and 2.355 becomes 2.36.
      SQLString &= Math.Round(NumeroOperai, 2).ToString.Replace(",", ".") & ","
      SQLString &= Math.Round(TolleranzaQuantitaVersamento, 6).ToString.Replace(",", ".") & ","
      SQLString &= NumeroMacchine & ","
      SQLString &= "'" & Utility.ValidateString(If(Reparto, ""), TelnoVan.TelnoVan.MatchType.String) & "',"
      SQLString &= "'" & Utility.ValidateString(If(CodMagazzino, ""), TelnoVan.TelnoVan.MatchType.String) & "',"
      ' Enum arguments are stored as their underlying integers, so renumbering tipoValCostoProd or
      ' ModalitaVersamento members changes the meaning of rows already stored.
      SQLString &= CInt(costoFisso) & ","
      SQLString &= Utility.Convert_BooleanToInt(VersAuto) & ","
      SQLString &= Utility.Convert_BooleanToInt(AbilitaMES) & ","
      SQLString &= Utility.Convert_BooleanToInt(AutoQueue) & ","
      SQLString &= Math.Round(PesoMassimo, 6).ToString.Replace(",", ".") & ","
      SQLString &= Math.Round(MinRilevazioneDefault, 6).ToString.Replace(",", ".") & ","
      SQLString &= Utility.Convert_BooleanToInt(VersaAZero) & ","
      SQLString &= "'" & Utility.ValidateString(If(Sede, ""), TelnoVan.TelnoVan.MatchType.String) & "',"
      SQLString &= CInt(ModalitaVersamento)
      SQLString &= ")"
      ' The command always takes the caller's transaction, so the connection must already be open
      ' and the transaction, if any, must belong to it.
      Dim SQLComm As New OdbcCommand(SQLString, DBdata, DBdataTran)
      ' Exactly one inserted row counts as success. Any other count is raised, logged in the catch
      ' and reported as False, which leaves the rollback to whoever owns the transaction.
      If SQLComm.ExecuteNonQuery() <> 1 Then
        Throw New Exception("er_InserisciImpiantoProduzione_Dati")
      End If
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  '''   Modifica un impianto di produzione
  ''' </summary>
  ''' <param name="Codice"></param>
  ''' <param name="Descrizione"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function ModificaImpiantoProduzione(ByVal Codice As String, ByVal Descrizione As String, ByVal LineaProduzione As String, ByVal FaseAssegnata As String, ByVal CodicePistola As String, _
                                             ByVal CostoOrarioMacchina As Decimal, ByVal CostoOrarioManodopera As Decimal, ByVal CostoOrarioAttrezzaggio As Decimal, ByVal SpecificaDipendenti As Boolean, _
                                             ByVal Controllo As Boolean, ByVal SommaOrdini As Boolean, ByVal PezziOra As Decimal, ByVal NumeroOperai As Decimal, ByVal TolleranzaQuantitaVersamento As Decimal, ByVal NumeroMacchine As Integer,
                                             ByVal Reparto As String, ByVal CodMagazzino As String, ByVal CostoFisso As tipoValCostoProd, ByVal VersAuto As Boolean,
                                             ByVal AbilitaMES As Boolean, ByVal AutoQueue As Boolean, ByVal PesoMassimo As Decimal, ByVal MinRilevazioneDefault As Decimal, ByVal VersaAZero As Boolean, ByVal Sede As String, ByVal ModalitaVersamento As ModalitaVersamento) As Boolean
    ' Transaction wrapper with the same open, commit, rollback and close sequence as the insert
    ' wrapper above.
    Dim DBdata As New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction

      ' A False from the inner update is turned into an exception so that the rollback in Catch
      ' runs.
      If (ModificaImpiantoProduzione(DBdata, DBdataTran, Codice, Descrizione, LineaProduzione, FaseAssegnata, CodicePistola, CostoOrarioMacchina, CostoOrarioManodopera, CostoOrarioAttrezzaggio, SpecificaDipendenti, _
                                      Controllo, SommaOrdini, PezziOra, NumeroOperai, TolleranzaQuantitaVersamento, NumeroMacchine, Reparto, CodMagazzino, CostoFisso, VersAuto, AbilitaMES, AutoQueue, PesoMassimo, MinRilevazioneDefault, VersaAZero, Sede, ModalitaVersamento) = False) Then
        Throw New Exception("er_ModificaImpiantoProduzione")
      End If

      DBdataTran.Commit()
      DBdata.Close()
      Return True
    Catch ex As Exception
      If (DBdataTran IsNot Nothing) Then
        DBdataTran.Rollback()
      End If
      Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function

  ''' <summary>
  '''   Modifica un impianto di produzione
  ''' </summary>
  ''' <param name="DBdata"></param>
  ''' <param name="DBdataTran"></param>
  ''' <param name="Codice"></param>
  ''' <param name="Descrizione"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function ModificaImpiantoProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal LineaProduzione As String, ByVal FaseAssegnata As String, ByVal CodicePistola As String, _
                                             ByVal CostoOrarioMacchina As Decimal, ByVal CostoOrarioManodopera As Decimal, ByVal CostoOrarioAttrezzaggio As Decimal, ByVal SpecificaDipendenti As Boolean, _
                                             ByVal Controllo As Boolean, ByVal SommaOrdini As Boolean, ByVal PezziOra As Decimal, ByVal NumeroOperai As Decimal, ByVal TolleranzaQuantitaVersamento As Decimal, ByVal NumeroMacchine As Integer,
                                             ByVal Reparto As String, ByVal CodMagazzino As String, ByVal CostoFisso As tipoValCostoProd, ByVal VersAuto As Boolean,
                                             ByVal AbilitaMES As Boolean, ByVal AutoQueue As Boolean, ByVal PesoMassimo As Decimal, ByVal MinRilevazioneDefault As Decimal, ByVal VersaAZero As Boolean, ByVal Sede As String, ByVal ModalitaVersamento As ModalitaVersamento) As Boolean
    ' Rewrites every editable column of the plant with the given CODICE and refreshes PWDATA,
    ' PWUTENTE and PWPROGRAMMA. CODICE, DITTA, STATO, TIPOIMPIANTO and the INUSE columns are left
    ' untouched, so the plant type cannot change here and a cancelled plant stays cancelled.
    ' Values are formatted the same way as in InserisciImpiantoProduzione.
    Try
      Dim SQLString As String

      SQLString = "UPDATE an_prz_impianti"
      SQLString &= " SET PWDATA=CURRENT_TIMESTAMP,"
      SQLString &= " PWUTENTE='" & Utility.ValidateString(Login.Utente, TelnoVan.TelnoVan.MatchType.String) & "',"
      SQLString &= " PWPROGRAMMA='" & Utility.ValidateString(Login.ApplicazioneDelTab, TelnoVan.TelnoVan.MatchType.String) & "',"
      ' Null strings become '' before validation, so passing Nothing clears a column rather than
      ' keeping its stored value.
      SQLString &= " DESCRIZIONE='" & Utility.ValidateString(If(Descrizione, ""), TelnoVan.TelnoVan.MatchType.String) & "',"
      SQLString &= " LINEAPRODUZIONE='" & Utility.ValidateString(If(LineaProduzione, ""), TelnoVan.TelnoVan.MatchType.String) & "',"
      SQLString &= " FASEASSEGNATA='" & Utility.ValidateString(If(FaseAssegnata, ""), TelnoVan.TelnoVan.MatchType.String) & "',"
      SQLString &= " CODICEPISTOLA='" & Utility.ValidateString(If(CodicePistola, ""), TelnoVan.TelnoVan.MatchType.String) & "',"
      SQLString &= " COSTOORARIOMACCHINA=" & Math.Round(CostoOrarioMacchina, 6).ToString.Replace(",", ".") & ","
      SQLString &= " COSTOORARIOMANODOPERA=" & Math.Round(CostoOrarioManodopera, 6).ToString.Replace(",", ".") & ","
      SQLString &= " COSTOORARIOATTREZZAGGIO=" & Math.Round(CostoOrarioAttrezzaggio, 6).ToString.Replace(",", ".") & ","
      SQLString &= " SPECIFICADIPENDENTI='" & SpecificaDipendenti.ToString.ToLower & "',"
      SQLString &= " CONTROLLO='" & Controllo.ToString.ToLower & "',"
      SQLString &= " SOMMAORDINI='" & SommaOrdini.ToString.ToLower & "',"
      SQLString &= " PEZZIORA=" & Math.Round(PezziOra, 6).ToString.Replace(",", ".") & ","
      SQLString &= " NUMEROOPERAI=" & Math.Round(NumeroOperai, 2).ToString.Replace(",", ".") & ","
      ' Here the tolerance is rounded to 6 decimals, as the insert does.
      SQLString &= " TOLLERANZAQUANTITAVERSAMENTO=" & Math.Round(TolleranzaQuantitaVersamento, 6).ToString.Replace(",", ".") & ","
      SQLString &= " NUMEROMACCHINE=" & NumeroMacchine & ","
      SQLString &= " REPARTO='" & Utility.ValidateString(If(Reparto, ""), TelnoVan.TelnoVan.MatchType.String) & "',"
      SQLString &= " CODMAGA='" & Utility.ValidateString(If(CodMagazzino, ""), TelnoVan.TelnoVan.MatchType.String) & "',"
      SQLString &= " COSTOFISSO=" & CInt(CostoFisso) & ","
      SQLString &= " VERSAUTO=" & Utility.Convert_BooleanToInt(VersAuto) & ","
      SQLString &= " ABILITAMES=" & Utility.Convert_BooleanToInt(AbilitaMES) & ","
      SQLString &= " AUTOQUEUE=" & Utility.Convert_BooleanToInt(AutoQueue) & ","
      SQLString &= " PESOMASSIMO=" & Math.Round(PesoMassimo, 6).ToString.Replace(",", ".") & ","
      SQLString &= " MINRILEVAZIONEDEFAULT=" & Math.Round(MinRilevazioneDefault, 6).ToString.Replace(",", ".") & ","
      SQLString &= " VERSAAZERO=" & Utility.Convert_BooleanToInt(VersaAZero) & ","
      SQLString &= " SEDE='" & Utility.ValidateString(If(Sede, ""), TelnoVan.TelnoVan.MatchType.String) & "',"
      SQLString &= " MODALITAVERSAMENTO = " & CInt(ModalitaVersamento)
      ' The row is found by CODICE alone, without the company condition the readers use. If the
      ' same code exists under several companies, more than one row is updated, the count check
      ' fails, and the outer overload rolls the update back.
      SQLString &= " WHERE CODICE='" & Utility.ValidateString(If(Codice, ""), TelnoVan.TelnoVan.MatchType.String) & "'"
      Dim SQLComm As New OdbcCommand(SQLString, DBdata, DBdataTran)
      ' An unknown code also gives 0 rows and so returns False.
      If SQLComm.ExecuteNonQuery() <> 1 Then
        Throw New Exception("er_ModificaImpiantoProduzione_Dati")
      End If
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  '''   Annulla un impianto di produzione
  ''' </summary>
  ''' <param name="Codice"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function AnnullaImpiantoProduzione(ByVal Codice As String) As Boolean
    ' Transaction wrapper for the logical cancel; the single SetFlag call either commits or rolls
    ' back as a unit.
    Dim DBdata As New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction

      If (AnnullaImpiantoProduzione(DBdata, DBdataTran, Codice) = False) Then
        ' The code is appended to the message so that the log shows which plant could not be
        ' cancelled.
        Throw New Exception("er_AnnullaImpiantoProduzione_" & Codice)
      End If

      DBdataTran.Commit()
      DBdata.Close()
      Return True
    Catch ex As Exception
      If (DBdataTran IsNot Nothing) Then
        DBdataTran.Rollback()
      End If
      Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function

  ''' <summary>
  '''   Annulla un impianto di produzione
  ''' </summary>
  ''' <param name="DBdata"></param>
  ''' <param name="DBdataTran"></param>
  ''' <param name="Codice"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function AnnullaImpiantoProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As Boolean

    ' Cancels a plant logically by calling Utility.SetFlag with the table, the value "A", the
    ' column STATO and a CODICE condition. The row stays in the table: RecuperaHashImpianti stops
    ' returning it, while RecuperaListaImpiantiDaMagazzino, which does not filter STATO, still
    ' does.
    Dim ListaCondizioni As StringCollection
    Dim Righe As Integer

    Try
      ListaCondizioni = New StringCollection
      ListaCondizioni.Add("CODICE='" & Utility.ValidateString(If(Codice, ""), TelnoVan.TelnoVan.MatchType.String) & "'")

      Righe = Utility.SetFlag(DBdata, DBdataTran, "an_prz_impianti", "A", "STATO", ListaCondizioni)
      ' Exactly one affected row is required: an unknown code (0) and a code present under several
      ' companies (more than 1) both fail.
      If Righe <> 1 Then
        Throw New Exception("er_AnnullaImpiantoProduzione")
      End If

      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  '''   Ripristina un impianto di produzione
  ''' </summary>
  ''' <param name="Codice"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function RipristinaImpiantoProduzione(ByVal Codice As String) As Boolean
    ' Transaction wrapper for the restore, structured like the cancel wrapper; the code is again
    ' included in the raised message.
    Dim DBdata As New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction

      If (RipristinaImpiantoProduzione(DBdata, DBdataTran, Codice) = False) Then
        Throw New Exception("er_RipristinaImpiantoProduzione_" & Codice)
      End If

      DBdataTran.Commit()
      DBdata.Close()
      Return True
    Catch ex As Exception
      If (DBdataTran IsNot Nothing) Then
        DBdataTran.Rollback()
      End If
      Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function

  ''' <summary>
  '''   Ripristina un impianto di produzione
  ''' </summary>
  ''' <param name="DBdata"></param>
  ''' <param name="DBdataTran"></param>
  ''' <param name="Codice"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function RipristinaImpiantoProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As Boolean
    ' Reverses AnnullaImpiantoProduzione with the same SetFlag call, writing '' into STATO, which
    ' is one of the values RecuperaHashImpianti treats as active.
    Dim ListaCondizioni As StringCollection
    Dim Righe As Integer

    Try
      ListaCondizioni = New StringCollection
      ListaCondizioni.Add("CODICE='" & Utility.ValidateString(If(Codice, ""), TelnoVan.TelnoVan.MatchType.String) & "'")

      Righe = Utility.SetFlag(DBdata, DBdataTran, "an_prz_impianti", "", "STATO", ListaCondizioni)
      ' As with the cancel, any count other than one is reported as False so that the owner of the
      ' transaction can roll back.
      If Righe <> 1 Then
        Throw New Exception("er_RipristinaImpiantoProduzione")
      End If

      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function
#End Region

#Region "'Controlli"

  ''' <summary>
  '''   Controlla la presenza di un codice di impianto
  ''' </summary>
  ''' <param name="Codice"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function ControllaCodiceUnivocoImpiantoProduzione(ByVal Codice As String) As Boolean
    ' Returns True when no plant uses the code. Any error also yields False, so a failed check
    ' reads the same as a code already in use.
    Dim DBdata As New OdbcConnection
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()

      Dim AppoggioTran As OdbcTransaction = Nothing
      Dim Risultato As Boolean = ControllaCodiceUnivocoImpiantoProduzione(DBdata, AppoggioTran, Codice)
      DBdata.Close()

      Return Risultato
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function

  ''' <summary>
  '''   Controlla la presenza di un codice di impianto
  ''' </summary>
  ''' <param name="DBdata"></param>
  ''' <param name="Codice"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function ControllaCodiceUnivocoImpiantoProduzione(ByRef DBdata As OdbcConnection, ByVal Codice As String) As Boolean
    ' Connection-only overload; it passes a null transaction and shares the inner method's meaning
    ' of True and False.
    Try
      Return ControllaCodiceUnivocoImpiantoProduzione(DBdata, Nothing, Codice)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  '''   Controlla la presenza di un codice di impianto
  ''' </summary>
  ''' <param name="DBdata"></param>
  ''' <param name="DBdataTran"></param>
  ''' <param name="Codice"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function ControllaCodiceUnivocoImpiantoProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As Boolean
    ' Counts every row with this CODICE regardless of DITTA and STATO, so a cancelled plant or one
    ' of another company still makes the code unavailable. A null Codice is searched as ''.
    Try
      Dim SQLString As String = "SELECT COUNT(*) FROM an_prz_impianti WHERE CODICE='" & Utility.ValidateString(If(Codice, ""), TelnoVan.TelnoVan.MatchType.String) & "'"
      Dim SQLComm As OdbcCommand
      If (DBdataTran Is Nothing) Then
        SQLComm = New OdbcCommand(SQLString, DBdata)
      Else
        SQLComm = New OdbcCommand(SQLString, DBdata, DBdataTran)
      End If
      ' A count of 0 gives True, and a count of 1 or more gives False. The Object returned by
      ' ExecuteScalar is compared with 0 through late binding.
      If SQLComm.ExecuteScalar > 0 Then Return False
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function
#End Region


  ''' <summary>
  '''   Restituisce tutti gli impianti di produzione associati al MES
  ''' </summary>
  ''' <returns></returns>
  Public Function RecuperaListaImpiantiMES() As ArrayList 'CampiImpianti(array)
    ' Opens its own connection and delegates to the two-argument overload with a null transaction.
    ' A Nothing result from it is raised as an exception so that it is logged here too, and the
    ' caller still receives Nothing.
    Dim DBdata As New OdbcConnection
    Dim AppoggioTran As OdbcTransaction
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      AppoggioTran = Nothing
      Dim ListaImpianti As ArrayList = RecuperaListaImpiantiMES(DBdata, AppoggioTran)
      If (ListaImpianti Is Nothing) Then Throw New Exception("er_RecuperaListaImpiantiMES")
      DBdata.Close()
      Return ListaImpianti
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If (DBdata.State <> ConnectionState.Closed) Then DBdata.Close()
    End Try
  End Function

#End Region

End Class
