' Loads product records from the an_prod table over ODBC and maps each row into a Prodotto,
' optionally with language-specific long and short descriptions. Most operations come in three
' overloads: one opens its own connection from the login's company connection string, one takes an
' open connection, and one also takes an optional transaction; the first two forward to the third.
' The search methods first run a LIKE query to collect matching codes, then reload each product by
' code through PrelevaProdotto. Every function catches exceptions, logs them with the login's user
' through the TelnoVan utility and returns Nothing instead of rethrowing.
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Odbc
Imports System.Collections

Imports TelnoVan


Partial Public Class FunzioniProdotti

#Region " Ambiente di lavoro "

  'Gestione Ambiente
  Private Login As TelnoVan.TelnoVan.StrutturaLogin
  ''' <summary>
  ''' Built in the constructor from the same login; every Catch in this class goes through its
  ''' LogRecord.
  ''' </summary>
  Private Utility As TelnoVan.TelnoVan

  ''' <summary>
  ''' The login must be supplied here because it provides the company connection string, the company
  ''' code used for the DITTA filter in every query, and the user recorded with logged errors.
  ''' </summary>
  Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
    Login = LoginValue
    Utility = New TelnoVan.TelnoVan(Login)
  End Sub

#End Region

#Region "Funzioni Interne"

  ''' <summary>
  ''' Metodo di caricamento dei dati struttura a partire dalla riga corrente di un enumeratore di righe
  ''' </summary>
  Public Function RiempiStrutturaProdotto(ByVal RigheDati As IEnumerator(Of DataRow), ByVal DescrizioniInLingua As ArrayList, ByVal DescrizioniBreviInLingua As ArrayList) As FunzioniProdotti.Prodotto
    ' Reads the row the enumerator currently points to and never advances it, so the caller must
    ' already have called MoveNext and got True. A missing column, or a value that cannot convert
    ' to its field's type, ends up in the Catch and the whole product is lost.
    Try
      Dim Temp As Prodotto = Nothing

      Temp.Inuse = RigheDati.Current("INUSE")
      Temp.UserInuse = RigheDati.Current("USERINUSE")
      Temp.PrgInuse = RigheDati.Current("PRGINUSE")
      Temp.PWData = RigheDati.Current("PWDATA")
      Temp.PWUtente = RigheDati.Current("PWUTENTE")
      Temp.PWProgramma = RigheDati.Current("PWPROGRAMMA")

      Temp.Ditta = RigheDati.Current("DITTA")
      Temp.Stato = RigheDati.Current("STATO")
      Temp.Codice = RigheDati.Current("CODICE")
      Temp.CodiceParte1 = RigheDati.Current("CODICEPARTE1")
      Temp.CodiceParte2 = RigheDati.Current("CODICEPARTE2")
      Temp.CodiceParte3 = RigheDati.Current("CODICEPARTE3")
      Temp.CodiceParte4 = RigheDati.Current("CODICEPARTE4")
      Temp.CodiceNoRevisione = RigheDati.Current("CODICENOREVISIONE")
      Temp.Revisione = RigheDati.Current("REVISIONE")
      Temp.TipoProdotto = RigheDati.Current("TIPOPRODOTTO")
      Temp.Descrizione = RigheDati.Current("DESCRIZIONE")
      Temp.DescrizioneBreve = RigheDati.Current("DESCRIZIONEBREVE")
      Temp.ClasseMerceologica = RigheDati.Current("CLASSEMERCEOLOGICA")
      Temp.UnitaMisura = RigheDati.Current("UM")
      Temp.UnitaMisuraTecnica = RigheDati.Current("UMTECNICA")
      Temp.RapportoUnitaMisura = RigheDati.Current("RAPPORTOUM")
      Temp.FornitoreSuggerito = RigheDati.Current("FORNITORESUGGERITO")
      Temp.CodiceCommerciale = RigheDati.Current("CODICECOMMERCIALE")
      Temp.Dimensioni = RigheDati.Current("DIMENSIONI")
      Temp.UnitaMisuraPeso = RigheDati.Current("UMPESO")
      Temp.Peso = RigheDati.Current("PESO")
      Temp.Materiale = RigheDati.Current("MATERIALE")
      Temp.Formato = RigheDati.Current("FORMATO")

      ' Obsoleto defaults to False. Concatenating the column with "" turns a database null into an
      ' empty string, so a blank or null value keeps False. Any other value goes to Boolean.Parse,
      ' which accepts only "True" or "False" in any case; a value such as "1" throws, and the row
      ' is lost through the Catch.
      Temp.Obsoleto = False
      If (RigheDati.Current("OBSOLETO") & "").trim() <> "" Then Temp.Obsoleto = Boolean.Parse(RigheDati.Current("OBSOLETO") & "")
      Temp.DataObsolescenza = RigheDati.Current("DATAOBSOLESCENZA")
      Temp.DistintaBase = RigheDati.Current("DISTINTABASE")
      Temp.LivelloMinimoDistintaBase = RigheDati.Current("LIVELLOMINIMODISTINTABASE")
      Temp.NumeroComponenti = RigheDati.Current("NUMEROCOMPONENTI")
      Temp.NumeroAssiemi = RigheDati.Current("NUMEROASSIEMI")
      Temp.Marca = RigheDati.Current("MARCA")
      Temp.Caratteristiche = RigheDati.Current("CARATTERISTICHE")
      Temp.CodiceGriglia = RigheDati.Current("CODICEGRIGLIA")
      Temp.DipendeDaGriglia = False
      ' Same blank-means-False rule as Obsoleto, except that the raw column value is handed to
      ' Boolean.Parse; that value is known to be non-blank at this point.
      If Not (RigheDati.Current("DIPENDEDAGRIGLIA") & "").ToString.Trim = "" Then Temp.DipendeDaGriglia = Boolean.Parse(RigheDati.Current("DIPENDEDAGRIGLIA"))
      Temp.AssoggettamentoIvaAcquisti = RigheDati.Current("ASSOGGETTAMENTOIVA")
      Temp.AssoggettamentoIvaVendita = RigheDati.Current("ASSOGGETTAMENTOIVAVENDITA")
      Temp.Famiglia = RigheDati.Current("FAMIGLIA")
      Temp.Gruppo = RigheDati.Current("GRUPPO")
      Temp.SottoGruppo = RigheDati.Current("SOTTOGRUPPO")
      Temp.CriterioPubblicazione = RigheDati.Current("CRITERIOPUBBLICAZIONE")
      Temp.TariffaDoganale = RigheDati.Current("TARIFFADOGANALE")
      Temp.OrigineMerce = RigheDati.Current("ORIGINEMERCE")
      Temp.LottoMinimo = RigheDati.Current("LOTTOMINIMO")
      ' Unlike Obsoleto and DipendeDaGriglia, this field gets no explicit False first, so a blank
      ' column leaves it at whatever value Temp already held.
      If (RigheDati.Current("UTILIZZAMULTIPLILOTTOMIN") & "").trim() <> "" Then Temp.UtilizzaMultipliLottoMin = Boolean.Parse(RigheDati.Current("UTILIZZAMULTIPLILOTTOMIN"))
      Temp.Modello = RigheDati.Current("MODELLO")
      Temp.MagazzinoPrelievoDefault = RigheDati.Current("MAGPRELIEVODEFAULT")
      Temp.ContoStandardAcquisti = RigheDati.Current("CONTOSTANDARDACQUISTI")
      Temp.ContoStandardVendite = RigheDati.Current("CONTOSTANDARDVENDITE")
      Temp.ContoStandardVendite = RigheDati.Current("CONTOSTANDARDVENDITE")
      'Dati Aggiunti
      Temp.DimensioniLun = RigheDati.Current("DIMENSIONILUN")
      Temp.DimensioniLar = RigheDati.Current("DIMENSIONILAR")
      Temp.DimensioniAlt = RigheDati.Current("DIMENSIONIALT")
      Temp.Volume = RigheDati.Current("VOLUME")
      Temp.EdizioneTavola = RigheDati.Current("EDIZIONETAVOLA")
      Temp.Cespite = RigheDati.Current("CESPITE")
      ' ArrayList.Clone makes a shallow copy, so each product gets its own list object while the
      ' description items themselves are shared. When the caller passes Nothing, the field is not
      ' assigned.
      If (DescrizioniInLingua IsNot Nothing) Then Temp.DescrizioniInLingua = DescrizioniInLingua.Clone()
      If (DescrizioniBreviInLingua IsNot Nothing) Then Temp.DescrizioniBreviInLingua = DescrizioniBreviInLingua.Clone()
      Temp.DataVarEdizione = RigheDati.Current("DATAVAREDIZIONE")
      Temp.ProdottoSostitutivo = RigheDati.Current("PRODOTTOSOSTITUTIVO")
      'CONAI
      Temp.PesoConai = RigheDati.Current("PESOCONAI")
      Temp.UsaXCalcConai = RigheDati.Current("USAXCALCCONAI")
      Temp.CategConai = RigheDati.Current("CATEGCONAI")
      'Gestione Livello Prodotto
      Select Case RigheDati.Current("LIVELLOPROD")
        Case LivelloProdotto.Fittizio
          Temp.LivelloProd = LivelloProdotto.Fittizio
        Case LivelloProdotto.ProdottoFinito
          Temp.LivelloProd = LivelloProdotto.ProdottoFinito
        Case LivelloProdotto.Semilavorato
          Temp.LivelloProd = LivelloProdotto.Semilavorato
        Case LivelloProdotto.MateriaPrima
          Temp.LivelloProd = LivelloProdotto.MateriaPrima
        Case LivelloProdotto.Servizi
          Temp.LivelloProd = LivelloProdotto.Servizi
        Case LivelloProdotto.DPI
          Temp.LivelloProd = LivelloProdotto.DPI
      End Select
      Temp.Tipologia = RigheDati.Current("TIPOLOGIA")
      Temp.CodiceLineaCommerciale = RigheDati.Current("CODICELINEACOMMERCIALE")
      Temp.Ean13 = RigheDati.Current("EAN13")
      Temp.CodCateFiscale = RigheDati.Current("CODCATEFISCALE")
      Temp.Rae = RigheDati.Current("RAE")
      Temp.UtilizzaConfezione = RigheDati.Current("UTILIZZACONFEZIONE")
      Temp.VoceDiCosto = RigheDati.Current("VOCEDICOSTO")
      Temp.PesoLordo = RigheDati.Current("PESOLORDO")
      Temp.VoceDiRicavo = RigheDati.Current("VOCEDIRICAVO")
      Temp.Kit = RigheDati.Current("KIT")
      Temp.EdizioneDistinta = RigheDati.Current("EDIZIONEDISTINTA")
      Temp.CategRae = RigheDati.Current("CATEGRAE")
      Temp.PesoRae = RigheDati.Current("PESORAE")
      Temp.PWINUSER = RigheDati.Current("PWINUSER")
      Temp.PWINDATE = RigheDati.Current("PWINDATE")
      Temp.UsaAdr = RigheDati.Current("USAADR")
      Temp.CateAdr = RigheDati.Current("CATEADR")
      Temp.ImballoAdr = RigheDati.Current("IMBALLOADR")
      Temp.PezziConf = RigheDati.Current("PEZZICONF")
      Temp.PezziPallet = RigheDati.Current("PEZZIPALLET")
      Temp.Scomparto = RigheDati.Current("SCOMPARTO")
      Temp.AreaIngombro = RigheDati.Current("AREAINGOMBRO")
      Temp.VolumeIngombro = RigheDati.Current("VOLUMEINGOMBRO")
      Temp.CentroDiCosto = RigheDati.Current("CENTRODICOSTO")
      Temp.OriPrefEU = RigheDati.Current("ORIPREFEU")
      Temp.CodONU = RigheDati.Current("CODONU")
      Temp.AliasImportazione = RigheDati.Current("ALIASIMPORT")
      Return Temp
    Catch ex As Exception
      ' The caller receives Nothing in place of a product; PrelevaProdotto stores that directly as
      ' its result.
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

#End Region

  ''' <summary>
  ''' Owns its connection: opens it from the company connection string, runs the transaction-aware
  ''' overload with no transaction, then closes it.
  ''' </summary>
  Public Function PrelevaProdotto(ByVal CodiceProdotto As String,
                                  Optional ByVal MultiLinguaDesc As Boolean = False,
                                  Optional ByVal MultiLinguaDescBreve As Boolean = False) As FunzioniProdotti.Prodotto
    Dim DBdata As New Odbc.OdbcConnection
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim Risultato As Prodotto = Me.PrelevaProdotto(DBdata, Nothing, CodiceProdotto, MultiLinguaDesc, MultiLinguaDescBreve)
      DBdata.Close()
      Return Risultato
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' The caller owns the connection, which must already be open; the work runs outside any
  ''' transaction.
  ''' </summary>
  Public Function PrelevaProdotto(ByRef DBdata As OdbcConnection,
                                  ByVal CodiceProdotto As String,
                                  Optional ByVal MultiLinguaDesc As Boolean = False,
                                  Optional ByVal MultiLinguaDescBreve As Boolean = False) As FunzioniProdotti.Prodotto
    Try
      Return Me.PrelevaProdotto(DBdata, Nothing, CodiceProdotto, MultiLinguaDesc, MultiLinguaDescBreve)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Core loader. When requested, the language descriptions are fetched first on the same
  ''' connection and transaction, so that every mapped row receives the same lists.
  ''' </summary>
  Public Function PrelevaProdotto(ByRef DBdata As OdbcConnection,
                                  ByRef DBdataTran As OdbcTransaction,
                                  ByVal CodiceProdotto As String,
                                  Optional ByVal MultiLinguaDesc As Boolean = False,
                                  Optional ByVal MultiLinguaDescBreve As Boolean = False) As FunzioniProdotti.Prodotto
    Try
      Dim DescrizioniInLingua As ArrayList = Nothing
      If MultiLinguaDesc Then
        DescrizioniInLingua = Me.RecuperaListaDescrizioneLingue(DBdata, DBdataTran, "an_prod_desc", CodiceProdotto, "")
      End If
      Dim DescrizioniBreviInLingua As ArrayList = Nothing
      If MultiLinguaDescBreve Then
        DescrizioniBreviInLingua = Me.RecuperaListaDescrizioneLingue(DBdata, DBdataTran, "an_prod_desb", CodiceProdotto, "")
      End If

      ' Rows whose DITTA is null or empty are shared across companies and match alongside the
      ' login's own company. ODBC binds ? markers by position, so the parameters below must be
      ' added in the order DITTA, then CODICE; their "@" names are not used for matching.
      Dim Stringa As String = "SELECT * FROM an_prod WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)" &
                              " AND CODICE=?"
      Dim QComand As OdbcCommand = Nothing
      ' When the connection has a pending transaction, ADO.NET requires the command to carry that
      ' transaction, so it is attached whenever one is given.
      If DBdataTran Is Nothing Then
        QComand = New OdbcCommand(Stringa, DBdata)
      Else
        QComand = New OdbcCommand(Stringa, DBdata, DBdataTran)
      End If
      ' Appending "" turns a Nothing company code or product code into an empty string, so the
      ' bound value is never null.
      QComand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
      QComand.Parameters.AddWithValue("@CODICE", CodiceProdotto & "")
      Dim QAdapter As New OdbcDataAdapter(QComand)
      Dim QTable As New DataTable
      QAdapter.Fill(QTable)

      ' If both a shared row and a company row exist for the same code, the loop maps both and the
      ' last one returned by the database wins. If no row matches, the freshly created Prodotto is
      ' returned with default fields, not Nothing.
      Dim Righe As IEnumerator(Of DataRow) = QTable.Rows.GetEnumerator()
      Dim Risultato As New Prodotto
      While Righe.MoveNext()
        Risultato = RiempiStrutturaProdotto(Righe, DescrizioniInLingua, DescrizioniBreviInLingua)
      End While

      QAdapter.Dispose()
      QTable.Dispose()

      Return Risultato
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Owns its connection like the single-product loader, but also closes it in Finally when an
  ''' exception leaves it open after Open.
  ''' </summary>
  Public Function RecuperaProdottiLike(Codice As String) As ArrayList
    Dim DBdata As New Odbc.OdbcConnection()
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim Risultato As ArrayList = Me.RecuperaProdottiLike(DBdata, Nothing, Codice)
      DBdata.Close()
      Return Risultato
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      ' After a normal Close the state is already Closed, so this only acts on the error path.
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function

  Public Function RecuperaProdottiLike(ByRef DBdata As OdbcConnection,
                               ByVal Codice As String) As ArrayList
    Try
      Return Me.RecuperaProdottiLike(DBdata, Nothing, Codice)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Only rows with a null or empty STATO are searched. The input is wrapped in % on both sides and
  ''' tested against both CODICE and DESCRIZIONE. For example, "AB" becomes "%AB%" and matches the
  ''' code "XAB1" or a description containing "ab", depending on the database's collation. An empty
  ''' input gives "%%", which matches every non-null value.
  ''' </summary>
  Public Function RecuperaProdottiLike(ByRef DBdata As OdbcConnection,
                                       ByRef DBdataTran As OdbcTransaction,
                                       ByVal Codice As String) As ArrayList
    Try
      Dim Risultato As New ArrayList
      Dim Stringa As String = "SELECT * FROM an_prod WHERE " &
                              "(DITTA IS NULL OR DITTA='' OR DITTA=?) AND " &
                              "(STATO IS NULL OR STATO='')"
      Stringa &= " AND (CODICE LIKE ?"
      Stringa &= " OR DESCRIZIONE LIKE ?)"

      Dim QComand As OdbcCommand = Nothing
      If DBdataTran Is Nothing Then
        QComand = New OdbcCommand(Stringa, DBdata)
      Else
        QComand = New OdbcCommand(Stringa, DBdata, DBdataTran)
      End If
      QComand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
      QComand.Parameters.AddWithValue("@CODICE", "%" & Codice & "%")
      QComand.Parameters.AddWithValue("@DESCRIZIONE", "%" & Codice & "%")
      Dim QAdapter As New OdbcDataAdapter(QComand)
      Dim QTable As New DataTable
      QAdapter.Fill(QTable)
      ' Each match is reloaded by code through a separate query, without language descriptions, so
      ' N matches cost N+1 queries. A reload that fails adds Nothing to the list instead of
      ' stopping the search.
      For Each Riga In QTable.Rows
        Risultato.Add(Me.PrelevaProdotto(DBdata, DBdataTran, Riga("CODICE"), False, False))
      Next
      Return Risultato
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Owns its connection, with the same open, forward and close-in-Finally pattern as
  ''' RecuperaProdottiLike.
  ''' </summary>
  Public Function PELTEZA_RecuperaProdottiLike_ParametriAggiuntivi(Codice As String) As ArrayList
    Dim DBdata As New Odbc.OdbcConnection()
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim Risultato As ArrayList = Me.PELTEZA_RecuperaProdottiLike_ParametriAggiuntivi(DBdata, Nothing, Codice)
      DBdata.Close()
      Return Risultato
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function

  Public Function PELTEZA_RecuperaProdottiLike_ParametriAggiuntivi(ByRef DBdata As OdbcConnection,
                               ByVal Codice As String) As ArrayList
    Try
      Return Me.PELTEZA_RecuperaProdottiLike_ParametriAggiuntivi(DBdata, Nothing, Codice)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Searches the extra-parameter table an_prod_pa. Its configuration is read on the plain
  ''' connection, without the transaction. An empty configuration is treated as an error: it is
  ''' thrown, logged, and the method returns Nothing.
  ''' </summary>
  Public Function PELTEZA_RecuperaProdottiLike_ParametriAggiuntivi(ByRef DBdata As OdbcConnection,
                                       ByRef DBdataTran As OdbcTransaction,
                                       ByVal Codice As String) As ArrayList
    Try
      Dim FunzioniParamAgg As New FunzioniParametriAggiuntivi(Login)
      Dim ListaConfigurazioneParamAgg As ArrayList = FunzioniParamAgg.RecuperaListaConfigurazioneParametriAggDiTabella(DBdata, "an_prod_pa", True)
      If (ListaConfigurazioneParamAgg.Count <= 0) Then Throw New Exception("er_RecuperaListaConfigurazioneParametriAggDiTabella an_prod_pa")

      Dim Risultato As New ArrayList
      Dim Stringa As String = "SELECT * FROM an_prod_pa WHERE " &
                              "(DITTA IS NULL OR DITTA='' OR DITTA=?) AND " &
                              "(STATO IS NULL OR STATO='')"
      Stringa &= " AND (CODICE LIKE ?"
      ' Each configured field whose name starts with BARCODE adds its own OR clause, and the count
      ' is kept so that exactly one value is bound per added marker. For example, configured
      ' fields BARCODE1 and BARCODE2 give "(CODICE LIKE ? OR BARCODE1 LIKE ? OR BARCODE2 LIKE ?)",
      ' which with DITTA makes four markers in total.
      Dim NumeroCampiBarcode As Integer = 0
      For Each ConfigurazioneParamAgg As FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg In ListaConfigurazioneParamAgg
        If ConfigurazioneParamAgg.Campo.StartsWith("BARCODE") Then
          Stringa &= " OR " & ConfigurazioneParamAgg.Campo & " LIKE ?"
          NumeroCampiBarcode += 1
        End If
      Next
      Stringa &= ")"

      Dim QComand As OdbcCommand = Nothing
      If DBdataTran Is Nothing Then
        QComand = New OdbcCommand(Stringa, DBdata)
      Else
        QComand = New OdbcCommand(Stringa, DBdata, DBdataTran)
      End If
      QComand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
      QComand.Parameters.AddWithValue("@CODICE", "%" & Codice & "%")
      ' Binding is by position, so the order must be DITTA, CODICE, then one value per barcode
      ' field in configuration order. Every barcode marker receives the same "%input%" pattern.
      For Indice As Integer = 1 To NumeroCampiBarcode
        QComand.Parameters.AddWithValue("@BARCODE" & Indice, "%" & Codice & "%")
      Next
      Dim QAdapter As New OdbcDataAdapter(QComand)
      Dim QTable As New DataTable
      QAdapter.Fill(QTable)
      ' Matches come from an_prod_pa, but each code is reloaded from an_prod, so the list holds
      ' Prodotto values rather than the extra-parameter data. A code present only in an_prod_pa
      ' yields an empty Prodotto.
      For Each Riga In QTable.Rows
        Risultato.Add(Me.PrelevaProdotto(DBdata, DBdataTran, Riga("CODICE"), False, False))
      Next
      Return Risultato
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function
End Class
