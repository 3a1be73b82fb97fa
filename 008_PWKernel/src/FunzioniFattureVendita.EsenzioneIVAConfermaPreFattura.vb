' Recomputes the VAT exemption of a sales invoice header and its rows, turns a prefattura into a
' numbered invoice, and wraps invoice creation from a DDT in connections it opens itself.
' Overloads that receive an ODBC connection and transaction do all their work inside it and never
' commit or roll back, so the caller decides the outcome. The overloads that open their own
' connections begin the transaction, call the inner overload and commit only when it succeeds.
' Every method catches its own exceptions, logs them through Utility.LogRecord and reports failure
' as False or -1 instead of rethrowing, so callers must check the return value. Inside, each
' failing step raises an exception whose message is an error key followed by the invoice or row
' key.
Imports System.Collections.Generic
Imports TelnoVan.TelnoVan
Imports System.Globalization
Imports TelnoVan.PWDialogs
Imports Ionic.Zip
Imports System.Collections.Specialized

Partial Public Class FunzioniFattureVendita

#Region "Ricalcolo Esenzione IVA Fatture di vendita e righe"
  ''' <summary>
  ''' Ricalcola l'esenzione IVA della testata della fattura vendita e di tutte le sue righe cambiando la causale 
  ''' </summary>
  ''' <param name="DBdata">Connessione da utilizzare</param>
  ''' <param name="DBdataTran">Transazione da usare</param>
  ''' <param name="ChiaveFattura">Chiave della fattura vendita</param>
  ''' <returns>TRUE se eseguita correttamente altrimenti FALSE</returns>
  ''' <remarks>Oltre agli identificativi della fattura vendita vengono utilizzati i seguenti parametri presenti nella 
  ''' sezione "GestioneFattureVendita" del programma:
  ''' "IMPORTOFATTMINBOLLO" usato per definire l'importo oltre il quale la fattura vendita è considerata Esente Bollo automaticamente.
  ''' </remarks>
  Public Function RicalcolaEsenzioneIVAFatturaVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal Provenienza As String) As Boolean

    ' Reads the header and the first available exemption declaration for the invoice's billing
    ' customer, date, total and causale. If one exists and the header exemption is not negative,
    ' the header is rewritten with that declaration code and a stamp flag; otherwise only the
    ' virtual stamp may be reapplied on insertion.
    Try
      ' Parameters come from the GestioneFattureVendita section, and only IMPORTOFATTMINBOLLO is
      ' read from them.
      Dim ParametriSWGZ As Dictionary(Of String, String) = Utility.GetParameters("GestioneFattureVendita", "", True)
      Dim ni As New System.Globalization.NumberFormatInfo()
      ni.CurrencyDecimalSeparator = "," ' serve a connvertire le stringhe introdotte da linea comando con il punto

      Dim objElementi As New FunzioniElementi(Login)
      Dim TestataFat As TestataFatturaVendita = RecuperaTestataFatturaVendita(DBdata, DBdataTran, ChiaveFattura)
      Dim IvaEsente As Integer = 0
      Dim ImportoFattMinBollo As Decimal = 0

      ' Commas in the parameter are turned into points before parsing, and a new NumberFormatInfo
      ' uses the point as its number decimal separator, so "100,50" and "100.50" both give 100.50.
      ' A missing or empty parameter leaves the threshold at 0, so on insertion every non-negative
      ' total reaches it.
      If ParametriSWGZ.ContainsKey("IMPORTOFATTMINBOLLO") AndAlso ParametriSWGZ("IMPORTOFATTMINBOLLO") <> "" Then _
        ImportoFattMinBollo = Decimal.Parse(ParametriSWGZ("IMPORTOFATTMINBOLLO").Replace(",", "."), ni)

      Dim dichiarazioniEsenzioneIVA As ArrayList = objElementi.RecuperaDichiarazioniEsenzioniDisponibili(DBdata, DBdataTran, _
                                                                                                         TestataFat.ClienteFatturazione, _
                                                                                                         TestataFat.DataFattura, _
                                                                                                         TestataFat.TotaleValAzienda, _
                                                                                                         TestataFat.Causale, _
                                                                                                         FunzioniAnagrafiche.TipoCausale.Vendita)

      ' Only the first declaration returned is used: its Codice is taken and the loop exits at
      ' once. An empty list leaves IvaEsente at 0, which sends control to the Else branch, while a
      ' Nothing list makes For Each throw, which the Catch turns into False.
      For Each Dichiarazione As FunzioniElementi.DichiarazioneEsenzione In dichiarazioniEsenzioneIVA
        IvaEsente = Dichiarazione.Codice
        Exit For
      Next

      Dim Bollo As Boolean = False
      ' The declaration is applied only when one was found and the header's current exemption is
      ' not negative; a header value below zero keeps its exemption untouched even when a
      ' declaration exists.
      If IvaEsente > 0 AndAlso Not (TestataFat.EsenzioneIva < 0) Then
        ' Provenienza is compared after Trim and case-sensitively, so only the exact lowercase
        ' "inserimento" recomputes the stamp from the total, and any other value keeps the
        ' header's current BolloVirtuale.
        If Provenienza.Trim = "inserimento" Then
          ' Totals strictly below the threshold get no stamp, and totals equal to or above it get
          ' one: with a threshold of 100, a total of 99.99 gives False and a total of 100 gives
          ' True.
          If TestataFat.TotaleValAzienda < ImportoFattMinBollo Then
            Bollo = False
          Else
            Bollo = True
          End If
        Else
          Bollo = TestataFat.BolloVirtuale
        End If
        ' Every header field is passed back as read except the exemption code, replaced by
        ' IvaEsente, and the stamp flag, replaced by Bollo; a False return becomes an exception so
        ' the Catch reports failure.
        If Not ModificaTestataFatturaVendita(DBdata, DBdataTran,
                                              TestataFat,
                                              TestataFat.NumeroFattura,
                                              TestataFat.DataFattura,
                                              TestataFat.IndirizzoClieFatt,
                                              TestataFat.RifClieSped,
                                              TestataFat.IndirizzoClieSped,
                                              TestataFat.Causale,
                                              TestataFat.Valuta,
                                              TestataFat.ModalitaPagamento,
                                              TestataFat.AspettoEsterioreDeiBeni1,
                                              TestataFat.AspettoEsterioreDeiBeni2,
                                              TestataFat.ModalitaConsegna,
                                              TestataFat.ModalitaSpedizione,
                                              TestataFat.Vettore,
                                              TestataFat.Vettore2,
                                              Convert.ToInt32(TestataFat.Colli),
                                              Convert.ToInt32(TestataFat.Pallet),
                                              TestataFat.PesoNetto,
                                              TestataFat.PesoLordo,
                                              TestataFat.PesoPallet,
                                              TestataFat.RiferimentiFatture,
                                              IvaEsente,
                                              TestataFat.ContattoRifFatturazione,
                                              TestataFat.ContattoRiFSpedizione,
                                              TestataFat.BancaAppoggio,
                                              TestataFat.OrigineMerce,
                                              TestataFat.ScontoPagamento,
                                              TestataFat.tipoScontoPag,
                                              TestataFat.vaScontoPag,
                                              False,
                                              TestataFat.ContattoRifIntestatario,
                                              TestataFat.IndirizzoIntestatario,
                                              TestataFat.BancaCliente,
                                              TestataFat.DataDecorrenzaPag,
                                              TestataFat.Cambio,
                                              TestataFat.RaggruppaRighe, TestataFat.NumeroDDTRiferimento,
                                              TestataFat.DataDDTRiferimento,
                                              TestataFat.MotivazioneDoc,
                                              TestataFat.DataCompetenza,
                                              Bollo,
                                              TestataFat.RifFattEle,
                                              TestataFat.FattDaEmettere,
                                              TestataFat.DataFattDaEmettere) Then Throw New Exception("er_ModificaTestataFatturaVendita_" & TestataFat.Chiave)
      Else
        ' With no usable declaration the header is left as it is. On insertion the stamp is still
        ' recalculated with the same threshold rule, but only when
        ' VerificaPresenzaIvaBolloVirtInFatt reports stResult.Vero for the invoice, and
        ' ApplicaBolloVirtuale then writes it.
        If Provenienza.Trim = "inserimento" Then
          If VerificaPresenzaIvaBolloVirtInFatt(DBdata, DBdataTran, ChiaveFattura) = stResult.Vero Then
            If TestataFat.TotaleValAzienda < ImportoFattMinBollo Then
              Bollo = False
            Else
              Bollo = True
            End If
            If Not ApplicaBolloVirtuale(DBdata, DBdataTran, ChiaveFattura, Bollo) Then Throw New Exception("er_ApplicaBolloVirtuale_" & ChiaveFattura)
          End If
        End If
      End If
      ' True covers three outcomes: the header was rewritten, the stamp was applied, or there was
      ' nothing to do.
      Return True
    Catch ex As Exception
      ' Exceptions from any step, parse errors in the parameter included, are logged with the
      ' current user and turned into False, and nothing is rolled back here.
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Ricalcola l'esenzione IVA della testata della fattura vendita e di tutte le sue righe cambiando la causale 
  ''' </summary>
  ''' <param name="DBdata">Connessione da utilizzare</param>
  ''' <param name="DBdataTran">Transazione da usare</param>
  ''' <param name="ChiaveFattura">Chiave della fattura vendita</param>
  ''' <returns>TRUE se eseguita correttamente altrimenti FALSE</returns>
  ''' <remarks></remarks>
  Public Function RicalcolaEsenzioneIVAFatturaVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal EsenzioneIVA As Integer) As Boolean
    ' Sets CODICEIVA on the invoice rows from an exemption key and then refreshes the header. A
    ' positive key writes the declaration's AssoggettamentoFiscale to every row in one statement,
    ' while zero or less recomputes the VAT code row by row.
    Try

      Dim objElementi As New FunzioniElementi(Login)
      Dim objListini As New FunzioniListini(Login)

      ' A positive EsenzioneIVA is used as a declaration key; zero or a negative value skips the
      ' declaration and sends each selected row through its own VAT lookup.
      If EsenzioneIVA > 0 Then
        ' Prelevo i Dati relativi alla Esenzione IVA
        Dim Esenzione As FunzioniElementi.DichiarazioneEsenzione = objElementi.PrelevaDichiarazioneEsenzione(DBdata, DBdataTran, EsenzioneIVA)
        ' A declaration whose Codice is not positive is treated as not found and aborts the call
        ' before any row changes.
        If Not (Esenzione.Codice > 0) Then Throw New Exception("ER_PrelevaDichiarazioneEsenzione_" & EsenzioneIVA)
        ' Righe
        Dim Sql As String = "UPDATE dt_fatven_rows"
        Sql += " SET PWDATA=CURRENT_TIMESTAMP,"
        Sql += " PWUTENTE=?,"
        Sql += " PWPROGRAMMA=?,"
        Sql += " CODICEIVA=?"
        ' The WHERE clause matches rows by CHIAVEFATTURA alone, so this update covers every row of
        ' the invoice whatever its type. ChiaveFattura is an Integer, so concatenating it puts
        ' only digits into the SQL text.
        Sql += " WHERE CHIAVEFATTURA=" & ChiaveFattura
        Dim Cmd As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
        ' ODBC binds ? placeholders by position, not by name, so these AddWithValue calls must
        ' stay in the same order as PWUTENTE, PWPROGRAMMA and CODICEIVA in the SQL. Appending ""
        ' turns a Nothing user or program into an empty string.
        Cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
        Cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
        Cmd.Parameters.AddWithValue("@CODICEIVA", (Esenzione.AssoggettamentoFiscale & "").Trim)
        Dim Ris As Integer = Cmd.ExecuteNonQuery()
        ' ExecuteNonQuery returns the number of rows changed, so an invoice without rows gives 0
        ' and still passes; only a negative result counts as failure.
        If Ris < 0 Then Throw New Exception("er_RicalcolaEsenzioneIVAFatturaVendita_" & ChiaveFattura)
      Else
        ' Without a declaration only rows of type RigaMerce, RigaMerceCentral, RigaMerceSost and
        ' RigaTrasporto are recalculated; their enum values are joined into a comma-separated list
        ' for RecuperaRigheFatturaVendita.
        Dim TipiRighe As String = stTipoRigaFatVen.RigaMerce & "," & stTipoRigaFatVen.RigaMerceCentral & "," & stTipoRigaFatVen.RigaMerceSost & "," & stTipoRigaFatVen.RigaTrasporto
        Dim Rows As ArrayList = RecuperaRigheFatturaVendita(DBdata, DBdataTran, ChiaveFattura, "", False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, TipiRighe, "")
        For Each Riga As RigaFattura In Rows
          ' Recupero i dati relativi alla tipologia di applicazione dell'esenzione per il cliente/fornitore-prodotto-omaggio
          Dim Assog As FunzioniAnagrafiche.AssoggettamentoFiscale = Nothing
          Dim Prodotto As String = ""
          Dim Servizio As String = ""
          ' A product row passes its code as Prodotto and a service row passes it as Servizio; any
          ' other row type leaves both empty, so the lookup receives neither.
          Select Case Riga.TipoRiga
            Case TipoRigaCicloAttivo.Prodotto
              Prodotto = Riga.Prodotto
            Case TipoRigaCicloAttivo.Servizio
              Servizio = Riga.Prodotto
          End Select
          Assog = objListini.RecuperaAssoggettamentoIva(DBdata, DBdataTran, Riga.ClienteFatturazione, Prodotto, Servizio, EsenzioneIVA, Riga.Omaggio, FunzioniAnagrafiche.TipoCausale.Vendita)
          Dim CodIva As String = (Assog.Codice & "").Trim
          ' A row with no VAT code stops the whole recalculation, and rows updated earlier in the
          ' loop stay pending in the caller's transaction.
          If CodIva = "" Then Throw New Exception("er_NO_IVA")
          Dim Sql As String = "UPDATE dt_fatven_rows"
          Sql += " SET PWDATA=CURRENT_TIMESTAMP,"
          Sql += " PWUTENTE=?,"
          Sql += " PWPROGRAMMA=?,"
          Sql += " CODICEIVA=?"
          Sql += " WHERE CHIAVE=" & Riga.Chiave
          Dim Cmd As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
          Cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
          Cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
          Cmd.Parameters.AddWithValue("@CODICEIVA", CodIva)
          ' Each row is updated by its own CHIAVE, so anything other than exactly one affected row
          ' is treated as an error.
          If Not (Cmd.ExecuteNonQuery() = 1) Then Throw New Exception("er_RicalcolaEsenzioneIVAFatturaVendita_Riga_" & Riga.Chiave)
        Next
      End If
      ' Both branches end here, recomputing the header on the same transaction after the rows are
      ' written; a False result makes the whole call fail.
      If Not AggiornaTestataFatturaVendita(DBdata, DBdataTran, ChiaveFattura, True, "ricalcolaesenzioneivafatturavendita", True, True, False, True) Then Throw New Exception("er_AggiornaTestataFatturaVendita_" & ChiaveFattura)

      Return True
    Catch ex As Exception
      ' Rows already updated before an error are not undone here, so the caller must roll back its
      ' transaction when this returns False.
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

#End Region

#Region "Prefattura"

  ''' <summary>
  ''' Standalone entry point: it opens a connection to the company database, runs the
  ''' connection-based overload inside a new transaction and commits only if that overload succeeds.
  ''' On any exception the transaction, if begun, is rolled back, the error is logged and False is
  ''' returned, and Finally closes the connection if it is still open.
  ''' </summary>
  Public Function ConfermaPreFattura(ChiaveFattura As Integer, DataNuovaFattura As Integer) As Boolean
    Dim DBData As New odbc.OdbcConnection
    Dim DBDataTran As Odbc.OdbcTransaction = Nothing
    Try
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()
      DBDataTran = DBData.BeginTransaction
      ' The empty Then branch means only a False result acts: it becomes an exception, so the
      ' rollback in Catch undoes every change made by the inner overload.
      If ConfermaPreFattura(DBData, DBDataTran, ChiaveFattura, DataNuovaFattura) Then
      Else
        Throw New Exception("er_ConfermaPreFattura_" & ChiaveFattura)
      End If
      DBDataTran.Commit()
      DBData.Close()
      Return True
    Catch Err As Exception
      ' DBDataTran stays Nothing when Open or BeginTransaction throws, which is why the Rollback
      ' is guarded.
      If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
      Utility.LogRecord(Err, Login.Utente)
      Return False
    Finally
      If DBData.State <> ConnectionState.Closed Then DBData.Close()
    End Try
  End Function

  ''' <summary>
  ''' Loads the header for the key and hands it to the overload that takes the header object; a
  ''' Chiave of zero or less from the lookup is treated as a missing invoice.
  ''' </summary>
  Public Function ConfermaPreFattura(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ChiaveFattura As Integer, DataNuovaFattura As Integer) As Boolean
    Try
      Dim TestataFat As TestataFatturaVendita = RecuperaTestataFatturaVendita(DBData, DBDataTran, ChiaveFattura)
      If TestataFat.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & ChiaveFattura)
      If ConfermaPreFattura(DBData, DBDataTran, TestataFat, DataNuovaFattura) Then
      Else
        Throw New Exception("er_ConfermaPreFattura_" & ChiaveFattura)
      End If
      Return True
    Catch Err As Exception
      Utility.LogRecord(Err, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Turns a prefattura into a final invoice. It reads the numbering configuration for the header's
  ''' causale, searches for a free number at the new date, rewrites the header with that number and
  ''' date, clears the PREFATTURA flag and finally records the number in the counter. Every step
  ''' runs on the caller's transaction, so undoing a partial run is left to the caller.
  ''' </summary>
  Public Function ConfermaPreFattura(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ObjFatVen As TestataFatturaVendita, DataNuovaFattura As Integer) As Boolean
    Try
      'parte in cui viene modificato il numero di fattura rispetto alla prefattura
      Dim objAnag As New FunzioniAnagrafiche(Login)
      Dim objPegasoWeb As New FunzioniPegasoWeb(Login)
      Dim objCausVen As FunzioniAnagrafiche.CausaleVendita
      objCausVen = objAnag.RecuperaCausaleVendita(DBData, DBDataTran, ObjFatVen.Causale)
      If (objCausVen.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & ObjFatVen.Causale)

      'Recupero la  configurazione per il calcolo del numero documento
      Dim ConfNumDoc As ArrayList = CType(objPegasoWeb.recuperaConfNumDocDaCausale(DBData, DBDataTran, "FATVEN", FunzioniAnagrafiche.TipoCausale.Vendita, objCausVen.TipoCausale, objCausVen.Codice).Values(0), ArrayList)
      If ConfNumDoc.Count <= 0 Then Throw New Exception("er_recuperaConfNumDocDaCausale_FATVEN")

      Dim numDoc As String = ""
      Dim DocOK As Boolean = False
      ' Numbers are proposed until one passes the uniqueness check. When a candidate is already
      ' taken, the counter is set to it before the next calcolaNumDoc call; if the proposed number
      ' never changes, the loop does not end.
      While Not DocOK

        numDoc = objPegasoWeb.calcolaNumDoc(DBData, DBDataTran, "FATVEN", FunzioniAnagrafiche.TipoCausale.Vendita, objCausVen.TipoCausale, objCausVen.Codice, DataNuovaFattura, "", 0, "", "", ConfNumDoc, True, False)
        ' An empty number from calcolaNumDoc aborts the confirmation, and the error key carries
        ' the prefattura's current number.
        If (numDoc & "").Trim = "" Then Throw New Exception("er_RecuperaProssimoContatoreNumeroFatturaVendita_" & ObjFatVen.NumeroFattura)
        DocOK = ControllaNumeroFatturaVenditaUnivoco(DBData, DBDataTran, numDoc, 0)
        If Not DocOK Then 'se il controllo ha ritornato falso, aggiorno il contatore e ricalcolo il numero documento
          ' The first four characters of DataNuovaFattura's decimal text are passed to
          ' SettaContatoreNumeroFatturaVendita; a value with fewer than four digits makes
          ' Substring throw, which the Catch turns into False.
          If Not SettaContatoreNumeroFatturaVendita(DBData, DBDataTran, numDoc, DataNuovaFattura.ToString.Substring(0, 4), ConfNumDoc) Then Throw New Exception("er_SettaContatoreNumeroFatturaVendita")
        End If
      End While

      ' The header is rewritten with the new number and DataNuovaFattura while every other field
      ' keeps its stored value, the exemption code and BolloVirtuale included; this call passes
      ' True where the exemption recalculation passes False.
      If Not ModificaTestataFatturaVendita(DBData, DBDataTran,
                                           ObjFatVen,
                                           numDoc,
                                           DataNuovaFattura,
                                           ObjFatVen.IndirizzoClieFatt,
                                           ObjFatVen.RifClieSped,
                                           ObjFatVen.IndirizzoClieSped,
                                           ObjFatVen.Causale,
                                           ObjFatVen.Valuta,
                                           ObjFatVen.ModalitaPagamento,
                                           ObjFatVen.AspettoEsterioreDeiBeni1,
                                           ObjFatVen.AspettoEsterioreDeiBeni2,
                                           ObjFatVen.ModalitaConsegna,
                                           ObjFatVen.ModalitaSpedizione,
                                           ObjFatVen.Vettore,
                                           ObjFatVen.Vettore2,
                                           Convert.ToInt32(ObjFatVen.Colli),
                                           Convert.ToInt32(ObjFatVen.Pallet),
                                           ObjFatVen.PesoNetto,
                                           ObjFatVen.PesoLordo,
                                           ObjFatVen.PesoPallet,
                                           ObjFatVen.RiferimentiFatture,
                                           ObjFatVen.EsenzioneIva,
                                           ObjFatVen.ContattoRifFatturazione,
                                           ObjFatVen.ContattoRiFSpedizione,
                                           ObjFatVen.BancaAppoggio,
                                           ObjFatVen.OrigineMerce,
                                           ObjFatVen.ScontoPagamento,
                                           ObjFatVen.tipoScontoPag,
                                           ObjFatVen.vaScontoPag,
                                           True,
                                           ObjFatVen.ContattoRifIntestatario,
                                           ObjFatVen.IndirizzoIntestatario,
                                           ObjFatVen.BancaCliente,
                                           ObjFatVen.DataDecorrenzaPag,
                                           ObjFatVen.Cambio,
                                           ObjFatVen.RaggruppaRighe, ObjFatVen.NumeroDDTRiferimento,
                                           ObjFatVen.DataDDTRiferimento,
                                           ObjFatVen.MotivazioneDoc,
                                           ObjFatVen.DataCompetenza,
                                           ObjFatVen.BolloVirtuale,
                                           ObjFatVen.RifFattEle,
                                           ObjFatVen.FattDaEmettere,
                                           ObjFatVen.DataFattDaEmettere) Then Throw New Exception("ER_ModificaTestataFatturaVendita_" & ObjFatVen.Chiave)

      Dim criteri As New Specialized.StringCollection
      criteri.Add("CHIAVE=" & ObjFatVen.Chiave)
      ' SetFlag must report exactly one header changed for the CHIAVE criterion when it sets
      ' PREFATTURA to 0.
      If Utility.SetFlag(DBData, DBDataTran, "dt_fatven_head", 0, "PREFATTURA", criteri) <> 1 Then Throw New Exception("er_SetFlagPREFATTURA_0_" & ObjFatVen.Chiave)

      ' This last call records the number actually assigned, after the header and flag updates
      ' have succeeded; inside the loop the counter was only set to numbers that were already
      ' taken.
      If Not SettaContatoreNumeroFatturaVendita(DBData, DBDatatran, numDoc, DataNuovaFattura.ToString.Substring(0, 4), ConfNumDoc) Then Throw New Exception("er_SettaContatoreNumeroFatturaVendita")
      Return True
    Catch Err As Exception
      Utility.LogRecord(Err, Login.Utente)
      Return False
    End Try
  End Function

#End Region

#Region "Fatturazione differita"

  ''' <summary>
  ''' Crea una fattura         
  ''' </summary>
  ''' <returns>chiave della fattura creata se la creazione è andata a buon fine altrimento -1 </returns>
  ''' <remarks></remarks>
  Public Function CreaFatturaDaDDTVendita(ByVal ChiaveDDT As Integer,
                                   ByVal PreFattura As Boolean,
                                   ByVal NumeroFattura As String,
                                   ByVal DataFattura As Integer,
                                   ByVal Causale As String,
                                   ByVal FiltroCausale As String,
                                   ByVal Descrizione As String,
                                   ByVal Intestatario As String,
                                   ByVal ClieFatt As String,
                                   ByVal IndirizzoClieFatt As Int32,
                                   ByVal rifClieSped As String,
                                   ByVal IndirizzoClieSped As Int32,
                                   ByVal Valuta As String,
                                   ByVal ModalitaPagamento As String,
                                   ByVal ModalitaSpedizione As String,
                                   ByVal ModalitaConsegna As String,
                                   ByVal AspettoEsterioreDeiBeni1 As String,
                                   ByVal AspettoEsterioreDeiBeni2 As String,
                                   ByVal Vettore As String,
                                   ByVal Vettore2 As String,
                                   ByVal ModalitaDistintaElos As Boolean,
                                   ByVal EsenzioneIva As Integer,
                                   ByVal ContattoRifFatturazione As Integer,
                                   ByVal ContattoRifSpedizione As Integer,
                                   ByVal BancaAppoggio As String,
                                   ByVal BancaCliente As String,
                                   ByVal OrigineMerce As String,
                                   ByVal ScontoPagamento As Decimal,
                                   ByVal tipoScontoPag As FunzioniModalitaPagamento.tipoScontoPag,
                                   ByVal ContattoRifIntestatario As Integer,
                                   ByVal IndirizzoIntestatario As Integer,
                                   ByVal DataDecorrenza As Integer,
                                   ByVal Cambio As Decimal,
                                   ByVal Raggruppa As RaggrupaRighe,
                                   ByVal Origine As String,
                                   ByVal RiferimentiDDT As String,
                                   ByVal DataRiferimentiDDT As String,
                                   ByVal RifFattEle As String,
                                   ByVal FattDaEmettere As Boolean,
                                   ByVal DataFattDaEmettere As Integer) As Integer
    ' Runs the connection-based CreaFatturaDaDDTVendita with a transaction on the company
    ' database, a transaction on the archive database and a third company connection without a
    ' transaction. It returns the new invoice key, or -1 on any failure.
    Dim DBdata As New Odbc.OdbcConnection
    Dim DBDataTran As Odbc.OdbcTransaction = Nothing
    Dim DBarch As New Odbc.OdbcConnection
    Dim DBArchTran As Odbc.OdbcTransaction = Nothing

    Dim DBAnagrafiche As New Odbc.OdbcConnection
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBDataTran = DBdata.BeginTransaction
      DBarch.ConnectionString = Login.DBArchivioString
      DBarch.Open()
      DBArchTran = DBarch.BeginTransaction
      ' DBAnagrafiche opens the company connection string again but begins no transaction, so
      ' anything done through it lies outside DBDataTran and is neither committed nor rolled back
      ' here.
      DBAnagrafiche.ConnectionString = Login.DBAziendaString
      DBAnagrafiche.Open()

      Dim ChiaveFat As Integer = CreaFatturaDaDDTVendita(DBdata, DBDataTran, DBarch, DBArchTran, DBAnagrafiche, ChiaveDDT, PreFattura, NumeroFattura, DataFattura, Causale, FiltroCausale, Descrizione, Intestatario, ClieFatt, IndirizzoClieFatt, rifClieSped, IndirizzoClieSped, Valuta, ModalitaPagamento, ModalitaSpedizione, ModalitaConsegna, AspettoEsterioreDeiBeni1, AspettoEsterioreDeiBeni2, Vettore, Vettore2, ModalitaDistintaElos, EsenzioneIva, ContattoRifFatturazione, ContattoRifSpedizione, BancaAppoggio, BancaCliente, OrigineMerce, ScontoPagamento, tipoScontoPag, ContattoRifIntestatario, IndirizzoIntestatario, DataDecorrenza, Cambio, Raggruppa, Origine, RiferimentiDDT, DataRiferimentiDDT, RifFattEle, FattDaEmettere, DataFattDaEmettere)
      ' A key of zero or less from the inner call becomes an exception, so both open transactions
      ' are rolled back and -1 is returned.
      If ChiaveFat <= 0 Then Throw New Exception("er_CreaFatturaDaDDTVendita_" & ChiaveDDT)
      ' Archive changes are committed first, then company changes.
      DBArchTran.Commit()
      DBArchTran = Nothing
      DBarch.Close()
      DBDataTran.Commit()
      DBDataTran = Nothing
      DBdata.Close()
      DBAnagrafiche.Close()
      Return ChiaveFat
    Catch Err As Exception
      Utility.LogRecord(Err, Login.Utente)
      ' The rollback runs after logging. Either transaction may still be Nothing if opening failed
      ' before it began, or once it has been committed.
      If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
      If Not DBArchTran Is Nothing Then DBArchTran.Rollback()
      Return -1
    Finally
      ' Finally closes each connection that is still open, whether the method returned the key or
      ' -1.
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
      If DBarch.State <> ConnectionState.Closed Then DBarch.Close()
      If DBAnagrafiche.State <> ConnectionState.Closed Then DBAnagrafiche.Close()
    End Try
  End Function

#End Region

End Class
