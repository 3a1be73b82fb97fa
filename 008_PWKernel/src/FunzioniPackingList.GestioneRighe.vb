Imports System.Collections.Specialized
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniPackingList

#Region "Righe"

#Region "Righe: inserimento"

  ''' <summary>
  ''' Aggiunge una riga allestimento al packing list
  ''' </summary>
  ''' <param name="DBdata">Connessione da usare per la transazione</param>
  ''' <param name="DBdataTran">Transazione con cui lavorare</param>
  ''' <param name="ChiaveTestata">Chiave della riga</param>
  ''' <param name="ChiaveAllestimento">Chiave dell'allestimento</param>
  ''' <param name="ChiaveRigaAllestimento">Chiave della riga allestimento</param>
  ''' <param name="TipoDDT">Tipo documento collegato riga</param>
  ''' <param name="ChiaveDDT">Chiave del documento collegato riga</param>
  ''' <param name="ChiaveRigaDDT">Chiave della riga del documento collegato riga</param>
  ''' <param name="CodiceProdotto">Codice prodotto</param>
  ''' <param name="TipoRiga">Tipo di riga</param>
  ''' <param name="QuantitaOrigine">Quantità origine presa da ciclo passivo ma modificabile manualmente</param>
  ''' <param name="NumPalletDa">Numero pallet iniziale visualizzato</param>
  ''' <param name="NumPalletA">Numero pallet finale visualizzato</param>
  ''' <param name="TipoPallet">Tipo pallet</param>
  ''' <param name="ChiaveImballoProd">Chiave dell'imballo</param>
  ''' <param name="GruppoImballo">Gruppo imballo</param>
  ''' <param name="ComponenteImballo">Componente imballo</param>
  ''' <param name="CapacitaImballo">Capacitaà imballo</param>
  ''' <param name="NumImballoDa">Numero imballo iniziale</param>
  ''' <param name="NumImballoA">Numero imballo finale</param>
  ''' <param name="QuantitaAssociata">Quantità salvata associata alla riga durante l'imballo</param>
  ''' <param name="UMPeso">UM del peso</param>
  ''' <param name="PesoNetto">Peso netto</param>
  ''' <param name="PesoLordo">Peso lordo</param>
  ''' <param name="DimLunImballo">Dimensione lunghezza imballo</param>
  ''' <param name="DimLarImballo">Dimensione larghezza imballo</param>
  ''' <param name="DimAltImballo">Dimensione altezza imballo</param>
  ''' <param name="DimensioniImballo">Dimensioni imballo leggibili</param>
  ''' <param name="VolumeImballo">Volume imballo</param>
  ''' <param name="DimLunPallet">Dimensione lunghezza pallet</param>
  ''' <param name="DimLarPallet">Dimensione larghezza pallet</param>
  ''' <param name="DimAltPallet">Dimensione altezza pallet</param>
  ''' <param name="DimensioniPallet">Dimensioni pallet leggibili</param>
  ''' <param name="VolumePallet">Volume pallet</param>
  ''' <param name="AggiornaTestata">Se vero, viene eseguito il ricalcolo dei dati di testata</param>
  ''' <param name="DescProdotto">Descrizione prodotto</param>
  ''' <param name="PesoPallet">Peso pallet</param>
  ''' <returns>La chiave della riga inserita</returns>
  Public Function InserisciRigaPackingList(ByRef DBdata As OdbcConnection, _
                                           ByRef DBdataTran As OdbcTransaction, _
                                           ByVal ChiaveTestata As Integer, _
                                           ByVal ChiaveAllestimento As Integer, _
                                           ByVal ChiaveRigaAllestimento As Integer, _
                                           ByVal TipoDDT As TipoDDT, _
                                           ByVal ChiaveDDT As Integer, _
                                           ByVal ChiaveRigaDDT As Integer, _
                                           ByVal CodiceProdotto As String, _
                                           ByVal TipoRiga As TipoRigaCicloAttivo, _
                                           ByVal QuantitaOrigine As Decimal, _
                                           ByVal NumPalletDa As Integer, _
                                           ByVal NumPalletA As Integer, _
                                           ByVal TipoPallet As String, _
                                           ByVal ChiaveImballoProd As Integer, _
                                           ByVal GruppoImballo As String, _
                                           ByVal ComponenteImballo As String, _
                                           ByVal CapacitaImballo As Decimal, _
                                           ByVal NumImballoDa As Integer, _
                                           ByVal NumImballoA As Integer, _
                                           ByVal QuantitaAssociata As Decimal, _
                                           ByVal UMPeso As String, _
                                           ByVal PesoNetto As Decimal, _
                                           ByVal PesoLordo As Decimal, _
                                           ByVal DimLunImballo As Decimal, _
                                           ByVal DimLarImballo As Decimal, _
                                           ByVal DimAltImballo As Decimal, _
                                           ByVal DimensioniImballo As String, _
                                           ByVal VolumeImballo As Decimal, _
                                           Optional ByVal DimLunPallet As Decimal = 0, _
                                           Optional ByVal DimLarPallet As Decimal = 0, _
                                           Optional ByVal DimAltPallet As Decimal = 0, _
                                           Optional ByVal DimensioniPallet As String = "", _
                                           Optional ByVal VolumePallet As Decimal = 0, _
                                           Optional ByVal AggiornaTestata As Boolean = False, _
                                           Optional ByVal DescProdotto As String = "", _
                                           Optional ByVal PesoPallet As Decimal = 0, _
                                           Optional ByVal CodIndiCons As Integer = 0) As Integer

    Try
      If Not Login.validLicense Then
        ' The license is checked before any SQL runs, so an invalid license never writes anything.
        Throw New Exception("er_validLicense")
      End If

      Dim sSQL As String

      sSQL = "INSERT INTO dt_pklist_rows (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
      sSQL &= "CHIAVE,CHIAVEPACKINGLIST,CHIAVEALLESTIMENTO,CHIAVERIGAALLESTIMENTO,TIPODDT,CHIAVEDDT,CHIAVERIGADDT,CODICEPRODOTTO,DESCRIZIONEPRODOTTO,TIPORIGA,QUANTITAORIGINE,"
      sSQL &= "NUMPALLETDA,NUMPALLETA,TIPOPALLET,CHIAVEIMBALLO,GRUPPOIMBALLO,COMPONENTEIMBALLO,CAPACITAIMBALLO,NUMIMBALLODA,NUMIMBALLOA,QUANTITAASSOCIATA,UMPESO,PESONETTO,PESOLORDO,"
      sSQL &= "DIMLUNIMBALLO,DIMLARIMBALLO,DIMALTIMBALLO,DIMENSIONIIMBALLO,VOLUMEIMBALLO,DIMLUNPALLET,DIMLARPALLET,DIMALTPALLET,DIMENSIONIPALLET,VOLUMEPALLET,PESOPALLET,CODINDICONS)"
      ' The new row starts with INUSE 0, an empty PRGINUSE and an empty STATO. The audit columns
      ' are filled from the current login.
      sSQL &= " VALUES(0,'" & Login.SessionID & "','',CURRENT_TIMESTAMP,"
      sSQL &= "'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
      'Chiave
      '#chiave
      sSQL &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_pklist_rows AS NEWK),"
      'Chiave testata
      '#chiavetestata
      sSQL &= ChiaveTestata & ","
      'Chiave allestimento
      '#chiaveallestimento
      sSQL &= ChiaveAllestimento & ","
      'Chiave riga allestimento
      '#chiaverigaallestimento
      sSQL &= ChiaveRigaAllestimento & ","
      'Tipo DDT
      '#tipoddt
      sSQL &= TipoDDT & ","
      'Chiave DDT
      '#chiaveddt
      sSQL &= ChiaveDDT & ","
      'Chiave riga DDT
      '#chiaverigaddt
      sSQL &= ChiaveRigaDDT & ","
      'Codice prodotto
      '#codiceprodotto
      sSQL &= "'" & Utility.ValidateString((CodiceProdotto & "").Trim, TelnoVan.TelnoVan.MatchType.ForDBQuotedField) & "',"
      'Descrizione prodotto
      '#descrizioneprodotto
      sSQL &= "'" & Utility.ValidateString((DescProdotto & "").Trim, TelnoVan.TelnoVan.MatchType.ForDBQuotedField) & "',"
      'Tipo riga
      '#tiporiga
      sSQL &= "'" & TipoRiga & "',"
      'Quantità origine
      '#quantitaorigine
      sSQL &= Math.Round(QuantitaOrigine, 6).ToString.Replace(",", ".") & ","
      'Numero pallet da
      '#numpalletda
      sSQL &= NumPalletDa & ","
      'Numero pallet a
      '#numpalleta
      sSQL &= NumPalletA & ","
      'Tipo pallet
      '#tipopallet
      sSQL &= "'" & Utility.ValidateString((TipoPallet & "").Trim, TelnoVan.TelnoVan.MatchType.ForDBQuotedField) & "',"
      'Chiave imballo
      '#chiaveimballo
      sSQL &= ChiaveImballoProd & ","
      'Gruppo Imballo
      '#gruppoimballo
      sSQL &= "'" & Utility.ValidateString((GruppoImballo & "").Trim, TelnoVan.TelnoVan.MatchType.ForDBQuotedField) & "',"
      'Componente imballo
      '#componenteimballo
      sSQL &= "'" & Utility.ValidateString((ComponenteImballo & "").Trim, TelnoVan.TelnoVan.MatchType.ForDBQuotedField) & "',"
      'Capacità imballo
      '#capacitaimballo
      sSQL &= Math.Round(CapacitaImballo, 6).ToString.Replace(",", ".") & ","
      'Numero imballo da
      '#numimballoda
      sSQL &= NumImballoDa & ","
      'Numero imballo a
      '#numimballoa
      sSQL &= NumImballoA & ","
      'Quantità associata
      '#quantitaassociata
      sSQL &= Math.Round(QuantitaAssociata, 6).ToString.Replace(",", ".") & ","
      'UM Peso
      '#umpeso
      sSQL &= "'" & Utility.ValidateString((UMPeso & "").Trim, TelnoVan.TelnoVan.MatchType.ForDBQuotedField) & "',"
      'Peso netto
      '#pesonetto
      sSQL &= Math.Round(PesoNetto, 6).ToString.Replace(",", ".") & ","
      'Peso lordo
      '#pesolordo
      sSQL &= Math.Round(PesoLordo, 6).ToString.Replace(",", ".") & ","
      'Dimensione lunghezza imballo
      '#dimlunimballo
      sSQL &= Math.Round(DimLunImballo, 6).ToString.Replace(",", ".") & ","
      'Dimensione larghezza imballo
      '#dimlarimballo
      sSQL &= Math.Round(DimLarImballo, 6).ToString.Replace(",", ".") & ","
      'Dimensione altezza imballo
      '#dimaltimballo
      sSQL &= Math.Round(DimAltImballo, 6).ToString.Replace(",", ".") & ","
      'Dimensioni imballo
      '#dimensioniimballo
      sSQL &= "'" & Utility.ValidateString(DimensioniImballo & "", TelnoVan.TelnoVan.MatchType.ForDBQuotedField) & "',"
      'Volume imballo
      '#volumeimballo
      sSQL &= Math.Round(VolumeImballo, 6).ToString.Replace(",", ".") & ","
      'Dimensione lunghezza pallet
      '#dimlunpallet
      sSQL &= Math.Round(DimLunPallet, 6).ToString.Replace(",", ".") & ","
      'Dimensione larghezza pallet
      '#dimlarpallet
      sSQL &= Math.Round(DimLarPallet, 6).ToString.Replace(",", ".") & ","
      'Dimensione altezza pallet
      '#dimaltpallet
      sSQL &= Math.Round(DimAltPallet, 6).ToString.Replace(",", ".") & ","
      'Dimensioni pallet
      '#dimensionipallet
      sSQL &= "'" & Utility.ValidateString(DimensioniPallet & "", TelnoVan.TelnoVan.MatchType.ForDBQuotedField) & "',"
      'Volume pallet
      '#volumepallet
      sSQL &= Math.Round(VolumePallet, 6).ToString.Replace(",", ".") & ","
      'Peso pallet
      '#pesopallet
      sSQL &= Math.Round(PesoPallet, 6).ToString.Replace(",", ".") & ","

      'Codice indirizzo consegna
      '#codindicons
      sSQL &= CodIndiCons & ")"

      Dim DbCmd As New OdbcCommand(sSQL, DBdata, DBdataTran)
      ' Exactly one row must be inserted. Any other count is treated as a failure.
      If DbCmd.ExecuteNonQuery <> 1 Then Throw New Exception("ER_InserisciRigaPackingList")

      ' If the read-back returns no value, 1 is returned as the key.
      Dim ChiaveRigaInserita As Integer = 1

      ' The new row was written with this session id in USERINUSE, so the highest key for this
      ' session, read inside the same transaction, is taken as the key of the inserted row.
      sSQL = "SELECT MAX(CHIAVE) FROM dt_pklist_rows WHERE USERINUSE = '" & Login.SessionID & "'"
      DbCmd = New OdbcCommand(sSQL, DBdata, DBdataTran)
      Dim ChiavePackingList As String = DbCmd.ExecuteScalar & ""

      ' ExecuteScalar may return DBNull or Nothing. Appending "" turns both into an empty string,
      ' which leaves the default of 1 in place.
      If (ChiavePackingList <> "") Then ChiaveRigaInserita = Integer.Parse(ChiavePackingList)

      ' The header is recalculated inside the same transaction, using the header key passed in, so
      ' it reflects the new row.
      If (AggiornaTestata) Then
        If Not (AggiornaTestataPackingList(DBdata, DBdataTran, ChiaveTestata)) Then Throw New Exception("er_AggiornaTestataPackingList_" & ChiaveTestata)
      End If

      Return ChiaveRigaInserita
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return -1
    End Try
  End Function

#End Region

#Region "Righe: modifica"

  ''' <summary>
  ''' Modifica una riga del packing list (stand-alone)
  ''' </summary>
  ''' <param name="ChiaveRiga">Chiave della riga packing list da modificare</param>
  ''' <param name="NumPalletDa">Numero pallet iniziale visualizzato</param>
  ''' <param name="NumPalletA">Numero pallet finale visualizzato</param>
  ''' <param name="TipoPallet">Tipo pallet</param>
  ''' <param name="ChiaveImballo">Chiave dell'imballo</param>
  ''' <param name="GruppoImballo">Gruppo imballo</param>
  ''' <param name="ComponenteImballo">Componente imballo</param>
  ''' <param name="CapacitaImballo">Capacitaà imballo</param>
  ''' <param name="NumImballoDa">Numero imballo iniziale</param>
  ''' <param name="NumImballoA">Numero imballo finale</param>
  ''' <param name="PesoNetto">Peso netto</param>
  ''' <param name="PesoLordo">Peso lordo</param>
  ''' <param name="DimLunImballo">Dimensione lunghezza imballo</param>
  ''' <param name="DimLarImballo">Dimensione larghezza imballo</param>
  ''' <param name="DimAltImballo">Dimensione altezza imballo</param>
  ''' <param name="DimensioniImballo">Dimensioni imballo leggibili</param>
  ''' <param name="VolumeImballo">Volume imballo</param>
  ''' <param name="DimLunPallet">Dimensione lunghezza pallet</param>
  ''' <param name="DimLarPallet">Dimensione larghezza pallet</param>
  ''' <param name="DimAltPallet">Dimensione altezza pallet</param>
  ''' <param name="DimensioniPallet">Dimensioni pallet leggibili</param>
  ''' <param name="VolumePallet">Volume pallet</param>
  ''' <param name="IFAggiornaTestataPackingList">Vero se deve essere aggiornata la testata del Packing List</param>
  ''' <param name="PesoPallet">Peso pallet</param>
  ''' <returns>Vero se riesce la modifica</returns>
  Public Function ModificaRigaPackingList(ByVal ChiaveRiga As Integer, _
                                          ByVal NumPalletDa As Integer, _
                                          ByVal NumPalletA As Integer, _
                                          ByVal TipoPallet As String, _
                                          ByVal ChiaveImballo As Integer, _
                                          ByVal GruppoImballo As String, _
                                          ByVal ComponenteImballo As String, _
                                          ByVal CapacitaImballo As Decimal, _
                                          ByVal NumImballoDa As Integer, _
                                          ByVal NumImballoA As Integer, _
                                          ByVal PesoNetto As Decimal, _
                                          ByVal PesoLordo As Decimal, _
                                          ByVal DimLunImballo As Decimal, _
                                          ByVal DimLarImballo As Decimal, _
                                          ByVal DimAltImballo As Decimal, _
                                          ByVal DimensioniImballo As String, _
                                          ByVal VolumeImballo As Decimal, _
                                          ByVal DimLunPallet As Decimal, _
                                          ByVal DimLarPallet As Decimal, _
                                          ByVal DimAltPallet As Decimal, _
                                          ByVal DimensioniPallet As String, _
                                          ByVal VolumePallet As Decimal, _
                                          ByVal IFAggiornaTestataPackingList As Boolean, _
                                          ByVal PesoPallet As Decimal) As Boolean

    ' Stand-alone version: it opens its own connection and transaction, and commits only if the
    ' transactional overload returns True.
    Dim DBDataIN As New System.Data.Odbc.OdbcConnection
    Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing

    Try
      DBDataIN.ConnectionString = Login.DBAziendaString
      DBDataIN.Open()
      DBDataTran = DBDataIN.BeginTransaction

      ' The inner overload catches its own exceptions and returns False. Throwing here sends that
      ' result to the Catch block, which rolls back.
      If Not ModificaRigaPackingList(DBDataIN, _
                                     DBDataTran, _
                                     ChiaveRiga, _
                                     NumPalletDa, _
                                     NumPalletA, _
                                     TipoPallet, _
                                     ChiaveImballo, _
                                     GruppoImballo, _
                                     ComponenteImballo, _
                                     CapacitaImballo, _
                                     NumImballoDa, _
                                     NumImballoA, _
                                     PesoNetto, _
                                     PesoLordo, _
                                     DimLunImballo, _
                                     DimLarImballo, _
                                     DimAltImballo, _
                                     DimensioniImballo, _
                                     VolumeImballo, _
                                     DimLunPallet, _
                                     DimLarPallet, _
                                     DimAltPallet, _
                                     DimensioniPallet, _
                                     VolumePallet, _
                                     IFAggiornaTestataPackingList, _
                                     PesoPallet) Then Throw New Exception("er_ModificaRigaPackingList")


      'Concludo transazione
      DBDataTran.Commit()
      DBDataIN.Close()

      Return True

    Catch Exc As Exception
      Utility.LogRecord(Exc, Login.Utente)
      ' The transaction is Nothing when Open or BeginTransaction failed, and then there is nothing
      ' to roll back.
      If Not DBDataTran Is Nothing Then
        DBDataTran.Rollback()
      End If
      Return False
    Finally
      ' Closes the connection on every path where the explicit Close after Commit was not reached.
      If DBDataIN.State <> ConnectionState.Closed Then DBDataIN.Close()
    End Try
  End Function

  ''' <summary>
  ''' Modifica una riga del packing list
  ''' </summary>
  ''' <param name="DBdata">Connessione da usare per la transazione</param>
  ''' <param name="DBdataTran">Transazione con cui lavorare</param>
  ''' <param name="ChiaveRiga">Chiave della riga packing list da modificare</param>
  ''' <param name="NumPalletDa">Numero pallet iniziale visualizzato</param>
  ''' <param name="NumPalletA">Numero pallet finale visualizzato</param>
  ''' <param name="TipoPallet">Tipo pallet</param>
  ''' <param name="ChiaveImballo">Chiave dell'imballo</param>
  ''' <param name="GruppoImballo">Gruppo imballo</param>
  ''' <param name="ComponenteImballo">Componente imballo</param>
  ''' <param name="CapacitaImballo">Capacitaà imballo</param>
  ''' <param name="NumImballoDa">Numero imballo iniziale</param>
  ''' <param name="NumImballoA">Numero imballo finale</param>
  ''' <param name="PesoNetto">Peso netto</param>
  ''' <param name="PesoLordo">Peso lordo</param>
  ''' <param name="DimLunImballo">Dimensione lunghezza imballo</param>
  ''' <param name="DimLarImballo">Dimensione larghezza imballo</param>
  ''' <param name="DimAltImballo">Dimensione altezza imballo</param>
  ''' <param name="DimensioniImballo">Dimensioni imballo leggibili</param>
  ''' <param name="VolumeImballo">Volume imballo</param>
  ''' <param name="DimLunPallet">Dimensione lunghezza pallet</param>
  ''' <param name="DimLarPallet">Dimensione larghezza pallet</param>
  ''' <param name="DimAltPallet">Dimensione altezza pallet</param>
  ''' <param name="DimensioniPallet">Dimensioni pallet leggibili</param>
  ''' <param name="VolumePallet">Volume pallet</param>
  ''' <param name="IFAggiornaTestataPackingList">Vero se deve essere aggiornata la testata del Packing List</param>
  ''' <param name="PesoPallet">Peso pallet</param>
  ''' <returns>Vero se riesce la modifica</returns>
  Public Function ModificaRigaPackingList(ByRef DBdata As OdbcConnection, _
                                          ByRef DBdataTran As OdbcTransaction, _
                                          ByVal ChiaveRiga As Integer, _
                                          ByVal NumPalletDa As Integer, _
                                          ByVal NumPalletA As Integer, _
                                          ByVal TipoPallet As String, _
                                          ByVal ChiaveImballo As Integer, _
                                          ByVal GruppoImballo As String, _
                                          ByVal ComponenteImballo As String, _
                                          ByVal CapacitaImballo As Decimal, _
                                          ByVal NumImballoDa As Integer, _
                                          ByVal NumImballoA As Integer, _
                                          ByVal PesoNetto As Decimal, _
                                          ByVal PesoLordo As Decimal, _
                                          ByVal DimLunImballo As Decimal, _
                                          ByVal DimLarImballo As Decimal, _
                                          ByVal DimAltImballo As Decimal, _
                                          ByVal DimensioniImballo As String, _
                                          ByVal VolumeImballo As Decimal, _
                                          ByVal DimLunPallet As Decimal, _
                                          ByVal DimLarPallet As Decimal, _
                                          ByVal DimAltPallet As Decimal, _
                                          ByVal DimensioniPallet As String, _
                                          ByVal VolumePallet As Decimal, _
                                          ByVal IFAggiornaTestataPackingList As Boolean, _
                                          ByVal PesoPallet As Decimal) As Boolean

    Try

      'Recupero i dati della riga
      Dim RigaPL As RigaPackingList = Me.RecuperaRigaPackingList(DBdata, DBdataTran, ChiaveRiga)
      ' A key of zero or below is taken as "row not found", and the update is not attempted.
      If RigaPL.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaPackingList")

      'Eseguo la modifica
      Dim Sql As String

      'Aggiornamento riga
      Sql = "UPDATE dt_pklist_rows"
      ' Every update also refreshes the timestamp, user and program audit columns.
      Sql &= " SET PWDATA=CURRENT_TIMESTAMP,"
      Sql &= " PWUTENTE='" & Login.Utente & "',"
      Sql &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
      Sql &= " NUMPALLETDA=" & NumPalletDa & ","
      Sql &= " NUMPALLETA=" & NumPalletA & ","
      ' Unlike the insert, the text values are not trimmed here before being stored.
      Sql &= " TIPOPALLET='" & Utility.ValidateString((TipoPallet & ""), TelnoVan.TelnoVan.MatchType.ForDBQuotedField) & "',"
      Sql &= " CHIAVEIMBALLO=" & ChiaveImballo & ","
      Sql &= " GRUPPOIMBALLO='" & Utility.ValidateString((GruppoImballo & ""), TelnoVan.TelnoVan.MatchType.ForDBQuotedField) & "',"
      Sql &= " COMPONENTEIMBALLO='" & Utility.ValidateString((ComponenteImballo & ""), TelnoVan.TelnoVan.MatchType.ForDBQuotedField) & "',"
      Sql &= " CAPACITAIMBALLO=" & Math.Round(CapacitaImballo, 6).ToString.Replace(",", ".") & ","
      Sql &= " NUMIMBALLODA=" & NumImballoDa & ","
      Sql &= " NUMIMBALLOA=" & NumImballoA & ","
      Sql &= " PESONETTO=" & Math.Round(PesoNetto, 6).ToString.Replace(",", ".") & ","
      Sql &= " PESOLORDO=" & Math.Round(PesoLordo, 6).ToString.Replace(",", ".") & ","
      Sql &= " DIMLUNIMBALLO=" & Math.Round(DimLunImballo, 6).ToString.Replace(",", ".") & ","
      Sql &= " DIMLARIMBALLO=" & Math.Round(DimLarImballo, 6).ToString.Replace(",", ".") & ","
      Sql &= " DIMALTIMBALLO=" & Math.Round(DimAltImballo, 6).ToString.Replace(",", ".") & ","
      Sql &= " DIMENSIONIIMBALLO='" & Utility.ValidateString((DimensioniImballo & ""), TelnoVan.TelnoVan.MatchType.ForDBQuotedField) & "',"
      Sql &= " VOLUMEIMBALLO=" & Math.Round(VolumeImballo, 6).ToString.Replace(",", ".") & ","
      Sql &= " DIMLUNPALLET=" & Math.Round(DimLunPallet, 6).ToString.Replace(",", ".") & ","
      Sql &= " DIMLARPALLET=" & Math.Round(DimLarPallet, 6).ToString.Replace(",", ".") & ","
      Sql &= " DIMALTPALLET=" & Math.Round(DimAltPallet, 6).ToString.Replace(",", ".") & ","
      Sql &= " DIMENSIONIPALLET='" & Utility.ValidateString((DimensioniPallet & ""), TelnoVan.TelnoVan.MatchType.ForDBQuotedField) & "',"
      Sql &= " VOLUMEPALLET=" & Math.Round(VolumePallet, 6).ToString.Replace(",", ".") & ","
      Sql &= " PESOPALLET=" & Math.Round(PesoPallet, 6).ToString.Replace(",", ".")
      Sql &= " WHERE CHIAVE=" & ChiaveRiga
      Dim Dbc As New OdbcCommand(Sql, DBdata, DBdataTran)
      ' Exactly one row must change. Zero means the key no longer exists, and the caller must roll
      ' back.
      If Dbc.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaRigaPackingList")

      'Aggiornamento righe legate allo stesso pallet o imballo
      If NumPalletDa <> 0 OrElse NumPalletA <> 0 Then
        ' Pallet data is copied to the other rows only if this row carries at least one pallet
        ' value or a pallet type. When every dimension, the description, volume and weight are
        ' zero or blank and the type is empty, the other rows keep their own pallet data, so a row
        ' edited without pallet data does not clear the shared pallet.
        If Not (DimLunPallet <= 0 AndAlso DimLarPallet <= 0 AndAlso DimAltPallet = 0 AndAlso DimensioniPallet.Trim = "" AndAlso VolumePallet <= 0 AndAlso PesoPallet <= 0) OrElse (TipoPallet & "").Trim <> "" Then
          Sql = "UPDATE dt_pklist_rows"
          Sql &= " SET PWDATA=CURRENT_TIMESTAMP,"
          Sql &= " PWUTENTE='" & Login.Utente & "',"
          Sql &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
          Sql &= " TIPOPALLET='" & Utility.ValidateString((TipoPallet & ""), TelnoVan.TelnoVan.MatchType.ForDBQuotedField) & "',"
          Sql &= " DIMLUNPALLET=" & Math.Round(DimLunPallet, 6).ToString.Replace(",", ".") & ","
          Sql &= " DIMLARPALLET=" & Math.Round(DimLarPallet, 6).ToString.Replace(",", ".") & ","
          Sql &= " DIMALTPALLET=" & Math.Round(DimAltPallet, 6).ToString.Replace(",", ".") & ","
          Sql &= " DIMENSIONIPALLET='" & Utility.ValidateString((DimensioniPallet & ""), TelnoVan.TelnoVan.MatchType.ForDBQuotedField) & "',"
          Sql &= " VOLUMEPALLET=" & Math.Round(VolumePallet, 6).ToString.Replace(",", ".") & ","
          ' Only the pallet type and the pallet measures are copied. The pallet numbers are
          ' already equal because they are part of the match.
          Sql &= " PESOPALLET=" & Math.Round(PesoPallet, 6).ToString.Replace(",", ".")
          ' The copy stays inside the same packing list and skips the edited row, which already
          ' has its values.
          Sql &= " WHERE CHIAVEPACKINGLIST=" & RigaPL.ChiavePackingList
          Sql &= " AND CHIAVE<>" & ChiaveRiga
          Sql &= " AND NUMPALLETDA=" & NumPalletDa
          Sql &= " AND NUMPALLETA=" & NumPalletA
          Dbc = New OdbcCommand(Sql, DBdata, DBdataTran)
          ' Zero affected rows is the normal result when no other row shares the pallet. Only a
          ' negative count is treated as failure.
          If Dbc.ExecuteNonQuery < 0 Then Throw New Exception("er_ModificaRigaPackingList")
        End If
      End If
      ' Same rule for boxes: the NumImballoDa/NumImballoA pair must match exactly, and 0 and 0
      ' means the row has no box, so no copy is made.
      If NumImballoDa <> 0 OrElse NumImballoA <> 0 Then
        ' The box data is copied to the other rows unless all box dimensions, description and
        ' volume are zero or blank and both the component and the net weight are empty. A non-zero
        ' gross weight always causes the copy, even when everything else is empty.
        If Not (DimLunImballo <= 0 AndAlso DimLarImballo <= 0 AndAlso DimAltImballo = 0 AndAlso DimensioniImballo.Trim = "" AndAlso VolumeImballo <= 0 AndAlso ((ComponenteImballo & "").Trim = "" AndAlso PesoNetto = 0)) OrElse PesoLordo <> 0 Then
          Sql = "UPDATE dt_pklist_rows"
          Sql &= " SET PWDATA=CURRENT_TIMESTAMP,"
          Sql &= " PWUTENTE='" & Login.Utente & "',"
          Sql &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
          Sql &= " COMPONENTEIMBALLO='" & Utility.ValidateString((ComponenteImballo & ""), TelnoVan.TelnoVan.MatchType.ForDBQuotedField) & "',"
          Sql &= " DIMLUNIMBALLO=" & Math.Round(DimLunImballo, 6).ToString.Replace(",", ".") & ","
          Sql &= " DIMLARIMBALLO=" & Math.Round(DimLarImballo, 6).ToString.Replace(",", ".") & ","
          Sql &= " DIMALTIMBALLO=" & Math.Round(DimAltImballo, 6).ToString.Replace(",", ".") & ","
          Sql &= " DIMENSIONIIMBALLO='" & Utility.ValidateString((DimensioniImballo & ""), TelnoVan.TelnoVan.MatchType.ForDBQuotedField) & "',"
          Sql &= " VOLUMEIMBALLO=" & Math.Round(VolumeImballo, 6).ToString.Replace(",", ".") & ","
          Sql &= " PESONETTO=" & Math.Round(PesoNetto, 6).ToString.Replace(",", ".") & ","
          ' Net and gross weight are copied together with the box data, so all rows of one box end
          ' up with the same weights. Group, capacity, box key and quantities stay specific to
          ' each row.
          Sql &= " PESOLORDO=" & Math.Round(PesoLordo, 6).ToString.Replace(",", ".")
          Sql &= " WHERE CHIAVEPACKINGLIST=" & RigaPL.ChiavePackingList
          Sql &= " AND CHIAVE<>" & ChiaveRiga
          Sql &= " AND NUMIMBALLODA=" & NumImballoDa
          Sql &= " AND NUMIMBALLOA=" & NumImballoA
          Dbc = New OdbcCommand(Sql, DBdata, DBdataTran)
          ' As with pallets, zero affected rows just means no other row shares the box.
          If Dbc.ExecuteNonQuery < 0 Then Throw New Exception("er_ModificaRigaPackingList")
        End If
      End If

      'Aggiorno il packinglist (se richiesto)
      If IFAggiornaTestataPackingList Then
        ' The header is recalculated last, after the sibling rows have been aligned, so its totals
        ' see the final values.
        If Not AggiornaTestataPackingList(DBdata, DBdataTran, RigaPL.ChiavePackingList) Then Throw New Exception("er_AggiornaTestataPackingList")
      End If


      Return True
    Catch Exc As Exception
      Utility.LogRecord(Exc, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Modifica solo l'indirizzo di consegna a una riga in packing list
  ''' </summary>
  ''' <param name="ChiaveRiga">Chiave della riga packing list da modificare</param>
  ''' <param name="CodIndiCons">Codice indirizzo di consegna da aggiornare</param>
  ''' <returns>Vero se riesce la modifica</returns>
  Public Function ModificaIndiConsRigaPackingList(ByVal ChiaveRiga As Integer, _
                                                  ByVal CodIndiCons As Integer) As Boolean

    ' Stand-alone version: only the delivery address is changed, in its own transaction, for this
    ' row and for the rows sharing its box.
    Dim DBDataIN As New System.Data.Odbc.OdbcConnection
    Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing

    Try
      DBDataIN.ConnectionString = Login.DBAziendaString
      DBDataIN.Open()
      DBDataTran = DBDataIN.BeginTransaction

      ' A False result from the inner overload is turned into an exception so the Catch block
      ' rolls back any partial update.
      If Not ModificaIndiConsRigaPackingList(DBDataIN, _
                                             DBDataTran, _
                                             ChiaveRiga, _
                                             CodIndiCons) Then Throw New Exception("er_ModificaRigaPackingList")

      'Concludo transazione
      DBDataTran.Commit()
      DBDataIN.Close()

      Return True

    Catch Exc As Exception
      Utility.LogRecord(Exc, Login.Utente)
      ' Nothing here means the connection or the transaction never opened.
      If Not DBDataTran Is Nothing Then
        DBDataTran.Rollback()
      End If
      Return False
    Finally
      If DBDataIN.State <> ConnectionState.Closed Then DBDataIN.Close()
    End Try
  End Function

  ''' <summary>
  ''' Modifica solo l'indirizzo di consegna a una riga in packing list
  ''' </summary>
  ''' <param name="DBdata">Connessione da usare per la transazione</param>
  ''' <param name="DBdataTran">Transazione con cui lavorare</param>
  ''' <param name="ChiaveRiga">Chiave della riga packing list da modificare</param>
  ''' <param name="CodIndiCons">Codice indirizzo di consegna da aggiornare</param>
  ''' <returns>Vero se riesce la modifica</returns>
  Public Function ModificaIndiConsRigaPackingList(ByRef DBdata As OdbcConnection, _
                                                  ByRef DBdataTran As OdbcTransaction, _
                                                  ByVal ChiaveRiga As Integer, _
                                                  ByVal CodIndiCons As Integer) As Boolean

    Try

      'Recupero i dati della riga
      Dim RigaPL As RigaPackingList = Me.RecuperaRigaPackingList(DBdata, DBdataTran, ChiaveRiga)
      ' A missing row stops the change before the address is written anywhere.
      If RigaPL.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaPackingList")

      'Eseguo la modifica
      Dim Sql As String

      'Aggiornamento riga
      Sql = "UPDATE dt_pklist_rows"
      Sql &= " SET PWDATA=CURRENT_TIMESTAMP,"
      Sql &= " PWUTENTE='" & Login.Utente & "',"
      Sql &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
      Sql &= " CODINDICONS=" & CodIndiCons
      Sql &= " WHERE CHIAVE=" & ChiaveRiga
      Dim Dbc As New OdbcCommand(Sql, DBdata, DBdataTran)
      ' Exactly one row must take the new address. Otherwise the whole change is rolled back by
      ' the caller.
      If Dbc.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaIndiConsRigaPackingList")

      'Aggiornamento righe legate allo stesso imballo
      If RigaPL.NumImballoDa <> 0 OrElse RigaPL.NumImballoA <> 0 Then
      Sql = "UPDATE dt_pklist_rows"
      Sql &= " SET PWDATA=CURRENT_TIMESTAMP,"
      Sql &= " PWUTENTE='" & Login.Utente & "',"
      Sql &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
      Sql &= " CODINDICONS=" & CodIndiCons
      ' The match uses the box numbers read before the update. As with the box-data copy, a row
      ' with 0 and 0 has no box, so no other row gets the new address.
      Sql &= " WHERE CHIAVEPACKINGLIST=" & RigaPL.ChiavePackingList
      Sql &= " AND CHIAVE<>" & ChiaveRiga
      Sql &= " AND NUMIMBALLODA=" & RigaPL.NumImballoDa
      Sql &= " AND NUMIMBALLOA=" & RigaPL.NumImballoA
      Dbc = New OdbcCommand(Sql, DBdata, DBdataTran)
      ' Zero affected rows is expected when no other row shares the box. Only a negative count
      ' aborts.
      If Dbc.ExecuteNonQuery < 0 Then Throw New Exception("er_ModificaIndiConsRigaPackingList_ImballiComuni")
      End If

      Return True
    Catch Exc As Exception
      Utility.LogRecord(Exc, Login.Utente)
      Return False
    End Try
  End Function

#End Region

#Region "Righe: cancellazione"

  ''' <summary>
  ''' Elimina una riga del packing list
  ''' </summary>
  ''' <param name="ChiaveRiga">Chiave della riga packing list da eliminare</param>
  ''' <param name="IfAggiornaTestataPackingList">Se vero, viene eseguito il ricalcolo dei dati di testata</param>
  ''' <returns>Vero se riesce la cancellazione</returns>
  Public Function EliminaRigaPackingList(ByVal ChiaveRiga As Integer, ByVal IfAggiornaTestataPackingList As Boolean) As Boolean

    ' Stand-alone delete: the details, notes, row and header update are committed together, or
    ' none of them are.
    Dim DBDataIN As New System.Data.Odbc.OdbcConnection
    Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing

    Try
      DBDataIN.ConnectionString = Login.DBAziendaString
      DBDataIN.Open()
      DBDataTran = DBDataIN.BeginTransaction

      ' The inner overload reports failure as False. Throwing turns that into a rollback of
      ' everything already deleted.
      If Not EliminaRigaPackingList(DBDataIN, _
                                    DBDataTran, _
                                    ChiaveRiga, _
                                    IfAggiornaTestataPackingList) Then Throw New Exception("er_EliminaRigaPackingList")

      'Concludo transazione
      DBDataTran.Commit()
      DBDataIN.Close()

      Return True

    Catch Exc As Exception
      Utility.LogRecord(Exc, Login.Utente)
      ' The transaction is Nothing if opening the connection failed.
      If Not DBDataTran Is Nothing Then
        DBDataTran.Rollback()
      End If
      Return False
    Finally
      If DBDataIN.State <> ConnectionState.Closed Then DBDataIN.Close()
    End Try
  End Function

  ''' <summary>
  ''' Elimina una riga del packing list
  ''' </summary>
  ''' <param name="DBdata">Connessione da usare per la transazione</param>
  ''' <param name="DBdataTran">Transazione con cui lavorare</param>
  ''' <param name="ChiaveRiga">Chiave della riga packing list da eliminare</param>
  ''' <param name="IfAggiornaTestataPackingList">Se vero, viene eseguito il ricalcolo dei dati di testata</param>
  ''' <returns>Vero se riesce la cancellazione</returns>
  Public Function EliminaRigaPackingList(ByRef DBdata As OdbcConnection, _
                                         ByRef DBdataTran As OdbcTransaction, _
                                         ByVal ChiaveRiga As Integer, _
                                         ByVal IfAggiornaTestataPackingList As Boolean) As Boolean

    Try
      'Recupero i dati della riga
      Dim RigaPL As RigaPackingList = Me.RecuperaRigaPackingList(DBdata, DBdataTran, ChiaveRiga)
      If RigaPL.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaPackingList")

      'Elimino i dettagli
      Dim Dettagli As List(Of DettaglioRigaPackingList) = Me.RecuperaDettagliRigaPackingList(DBdata, DBdataTran, ChiaveRiga)
      ' Details are deleted before the row, then the notes, then the row, then the header
      ' recalculation. The header is recalculated last so its totals no longer include this row.
      For Each Dettaglio As DettaglioRigaPackingList In Dettagli
        If Not EliminaDettaglioRigaPackingList(DBdata, DBdataTran, Dettaglio.Chiave, False, False) Then Throw New Exception("er_EliminaDettaglioRigaPackingList")
      Next

      'Elimino le note (se ci sono)
      Dim Note As ArrayList = Me.RecuperaNoteRigaPackingList(DBdata, DBdataTran, ChiaveRiga, FunzioniCommenti.ModalitaRestituzioneNota.Html)
      ' The notes lookup may return Nothing when the row has none. Nothing counts as "no notes",
      ' not as an error.
      If Not Note Is Nothing Then
        For Each Nota As FunzioniCommenti.Nota In Note
          If Not (EliminaNotaRigaPackingList(DBdata, DBdataTran, Nota, False)) Then Throw New Exception("er_EliminaNotaRigaPackingList")
        Next
      End If

      'Cancello riga
      Dim SC As New StringCollection
      SC.Add("CHIAVE=" & ChiaveRiga)
      ' The delete must remove exactly one row. Any other count aborts, and the calling wrapper
      ' rolls back the details and notes already deleted.
      If Utility.DeleteRecord(DBdata, DBdataTran, "dt_pklist_rows", SC, True) <> 1 Then Throw New Exception("er_EliminaRigaPackingList")

      'Aggiorno il packinglist (se richiesto)
      If IfAggiornaTestataPackingList Then
        If Not AggiornaTestataPackingList(DBdata, DBdataTran, RigaPL.ChiavePackingList) Then Throw New Exception("er_AggiornaTestataPackingList")
      End If

      Return True
    Catch Exc As Exception
      Utility.LogRecord(Exc, Login.Utente)
      Return False
    End Try
  End Function

#End Region

#Region "Righe: operazioni di utilità"

  ''' <summary>
  ''' Riallinea una riga ai dati correnti nelle tabelle collegate
  ''' </summary>
  ''' <param name="ChiaveRiga">Chiave della riga packing list da aggiornare</param>
  ''' <param name="IfAggiornaTestataPackingList">Se vero, viene eseguito il ricalcolo dei dati di testata</param>
  ''' <returns>Vero se riesce l'aggiornamento</returns>
  Public Function AggiornaRigaPackingList(ByVal ChiaveRiga As Integer, ByVal IfAggiornaTestataPackingList As Boolean) As Boolean

    ' Stand-alone version of the realignment. It commits only when the transactional overload
    ' succeeds.
    Dim DBDataIN As New System.Data.Odbc.OdbcConnection
    Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing

    Try
      DBDataIN.ConnectionString = Login.DBAziendaString
      DBDataIN.Open()
      DBDataTran = DBDataIN.BeginTransaction

      ' A False result is turned into an exception so the Catch block rolls back.
      If Not AggiornaRigaPackingList(DBDataIN, _
                                     DBDataTran, _
                                     ChiaveRiga, _
                                     IfAggiornaTestataPackingList) Then Throw New Exception("er_AggiornaRigaPackingList")

      'Concludo transazione
      DBDataTran.Commit()
      DBDataIN.Close()

      Return True

    Catch Exc As Exception
      Utility.LogRecord(Exc, Login.Utente)
      ' The transaction is Nothing if the connection never opened.
      If Not DBDataTran Is Nothing Then
        DBDataTran.Rollback()
      End If
      Return False
    Finally
      If DBDataIN.State <> ConnectionState.Closed Then DBDataIN.Close()
    End Try
  End Function

#End Region

#End Region

End Class
