' Copies records read through the DBAS400 connection into the local company database, using the
' FunzioniProdotti, FunzioniDistintaBase and FunzioniElementi helpers. It handles the notes of a
' product, the child components of a product, and customer or supplier elements with their
' address. Each worker method first loads its source rows fully into a DataTable. It then writes
' through the caller's DBData connection and DBDataTran transaction. On failure it logs the
' exception under CodiceTask and returns False instead of throwing. The element import has three
' layers: one overload opens all connections, one only opens a transaction, and the innermost does
' the work, so commit and rollback happen only in the outer two. The structures and enums below
' carry data and hold no logic.
Imports System.Collections.Specialized
Imports System.Data.Odbc
Imports System.Web
Imports System.Web.UI.WebControls
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniMigrazioniDati

#Region "Pelletteria"

    ''' <summary>
    ''' Replaces every note of Prodotto with a single note built from source rows. Existing notes
    ''' are fetched in Html mode and deleted. Then all BART14 rows for the product with BARTOP='S'
    ''' are joined and inserted as one note. It never commits or rolls back, so after a False result
    ''' the deletions stay pending in DBDataTran and the caller must roll that transaction back.
    ''' </summary>
    Public Function Pelletteria_ImportNoteProdottoASPW(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBAS400 As OdbcConnection, CodiceTask As String, Prodotto As String) As Boolean
        Dim Esito As Boolean
        Try
            Dim FunzProd As New FunzioniProdotti(Login)
            Dim StrSql As String = ""
            Dim DBCommand As OdbcCommand = Nothing
            Dim ListaNote As ArrayList = FunzProd.RecuperaNote(DBData, DBDataTran, Prodotto, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If ListaNote IsNot Nothing AndAlso ListaNote.Count > 0 Then
                For Each Nota As FunzioniCommenti.Nota In ListaNote
                    ' Any failed deletion aborts the import through the Catch, and CInt also
                    ' throws there if a note key is not numeric.
                    If Not FunzProd.EliminaNota(DBData, DBDataTran, CInt(Nota.Chiave), Prodotto, False) Then Throw New Exception("er_EliminaNotaProd_" & Nota.Chiave)
                Next
            End If
            Dim TestoNota As String = ""
            ' The product code is compared with the trimmed BART02, so source codes padded with
            ' spaces still match.
            StrSql = "SELECT * FROM P2F0301F.BART14 WHERE TRIM(BART02)=? AND BARTOP='S'"
            DBCommand = New OdbcCommand(StrSql, DBAS400)
            DBCommand.Parameters.AddWithValue("?", Prodotto)
            Dim DBAdapter As New OdbcDataAdapter(DBCommand)
            Dim DBTable As New DataTable
            ' Fill loads every row into memory first, so the reader below works on the DataTable
            ' and does not keep reading from the DBAS400 connection.
            DBAdapter.Fill(DBTable)
            Dim DBRead As IDataReader = DBTable.CreateDataReader
            While DBRead.Read
                ' Each line is trimmed and appended with no separator; for example, rows "ABC "
                ' and "DEF" give "ABCDEF". Appending "" turns a DBNull into an empty string before
                ' Trim.
                TestoNota = TestoNota & (DBRead("BART03") & "").trim
            End While
            DBRead.Close()
            ' The note is inserted even when no source row matched, in which case its text is
            ' empty.
            If Not FunzProd.InserisciNota(DBData, DBDataTran, Prodotto, TestoNota, "ORDINEPRODUZIONE", False, FunzioniProdotti.TipoNotaProdotto.Normale, "", False, 0, Nothing) Then Throw New Exception("er_InserisciNota_" & Prodotto)
            Esito = True
        Catch ex As Exception
            Utility.LogRecord(ex, CodiceTask)
            Console.WriteLine(ex.Message)
            Esito = False
        End Try
        Return Esito
    End Function

    ''' <summary>
    ''' Rebuilds the children of Prodotto from BDISF0. All current children are deleted, then each
    ''' source row is linked with quantity DISBA6 and a sequence of 10, 20, 30… in DISBA2 order. A
    ''' child code not yet present locally is imported first through Pelletteria_ImportProdottoASPW,
    ''' which gets the same connections, transaction and ListaProdAnalizzati. Commit and rollback
    ''' are left to the caller, as in the note import.
    ''' </summary>
    Public Function Pelletteria_ImportDistintaProdottoASPW(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, ByRef DBAS400 As OdbcConnection, CodiceTask As String, Prodotto As String, Optional ByRef ListaProdAnalizzati As StringCollection = Nothing) As Boolean
        Dim Esito As Boolean
        Try
            Dim FunzProd As New FunzioniProdotti(Login)
            Dim FunzDistinta As New FunzioniDistintaBase(Login)
            Dim StrSql As String = ""
            Dim DBCommand As OdbcCommand = Nothing
            ' Each child found is deleted by its Padre, Codice and Sequenza, so the product has no
            ' children before the rebuild starts.
            Dim ListaFigli As ArrayList = FunzDistinta.RecuperaFigli(DBData, DBDataTran, Prodotto, 0, "", 1, False)
            If ListaFigli IsNot Nothing AndAlso ListaFigli.Count > 0 Then
                For Each Figlio As FunzioniDistintaBase.DistintaBase In ListaFigli
                    If Not FunzDistinta.EliminaDistinta(DBData, DBDataTran, Figlio.Padre, Figlio.Codice, Figlio.Sequenza, False, 0) Then Throw New Exception("er_EliminaDistinta_" & Figlio.Padre & "_" & Figlio.Codice)
                Next
            End If
            Dim ProdFiglio As New FunzioniProdotti.Prodotto
            Dim Sequenza As Integer = 0
            ' Only rows with an empty DISB10 and a nonzero DISBA2 are read, and ORDER BY DISBA2
            ' sets the order that the sequence numbers follow.
            StrSql = "SELECT * FROM P2F0301F.BDISF0 WHERE DISB10='' AND TRIM(DISBA1)=? AND DISBA2<>0 ORDER BY DISBA2"
            DBCommand = New OdbcCommand(StrSql, DBAS400)
            DBCommand.Parameters.AddWithValue("?", Prodotto)
            Dim DBAdapter As New OdbcDataAdapter(DBCommand)
            Dim DBTable As New DataTable
            DBAdapter.Fill(DBTable)
            Dim DBRead As IDataReader = DBTable.CreateDataReader
            While DBRead.Read
                ' Sequence numbers rise by 10 from 10 whatever the DISBA2 values are; three rows
                ' get 10, 20 and 30.
                Sequenza += 10
                ProdFiglio = FunzProd.PrelevaProdotto(DBData, DBDataTran, (DBRead("DISBA3") & "").trim, False, False)
                ' A blank Codice from PrelevaProdotto means the child is not present locally, so
                ' it is imported before the link is created.
                If Trim(ProdFiglio.Codice) = "" Then
                    If Not Pelletteria_ImportProdottoASPW(DBData, DBDataTran, DBDataRead, DBAS400, CodiceTask, (DBRead("DISBA3") & "").trim, ListaProdAnalizzati) Then Throw New Exception("er_Pelletteria_ImportProdottoASPW_" & (DBRead("DISBA3") & "").trim)
                End If
                ' CDec throws if DISBA6 is DBNull, which fails the whole rebuild through the
                ' Catch.
                If Not FunzDistinta.AggiungiFiglio(DBData, DBDataTran, Prodotto, (DBRead("DISBA3") & "").trim, CDec(DBRead("DISBA6")), 0, 99999999, Sequenza, False, 0, "", False) Then Throw New Exception("er_AggiungiFiglio_" & (DBRead("DISBA3") & "").trim & "_Padre_" & Prodotto)
            End While
            DBRead.Close()
            Esito = True
        Catch ex As Exception
            Utility.LogRecord(ex, CodiceTask)
            Console.WriteLine(ex.Message)
            Esito = False
        End Try
        Return Esito
    End Function

    ''' <summary>
    ''' Entry point that owns its connections. DBData and DBDataRead open on DBAziendaString and
    ''' DBAS400 on DBAzienda2String. It starts a transaction on DBData, delegates to the
    ''' transactional overload and commits only when that returns True. Any failure rolls the
    ''' transaction back, and the Finally closes whichever connections are still open, including
    ''' after an Open that failed partway.
    ''' </summary>
    Public Function Pelletteria_ImportazioneElementiASPW(ChiaveTask As Integer, CodiceTask As String, Libreria As String, TipoElemento As String, CodElementoAS As String) As Boolean
        Dim Esito As Boolean
        Dim DBAS400 As New OdbcConnection
        Dim DBData As New OdbcConnection
        Dim DBDataRead As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBDataRead.ConnectionString = Login.DBAziendaString
            DBAS400.ConnectionString = Login.DBAzienda2String
            DBData.Open()
            DBDataRead.Open()
            DBAS400.Open()
            DBDataTran = DBData.BeginTransaction
            ' A False result is turned into an exception so that the Catch performs the rollback.
            If Not Pelletteria_ImportazioneElementiASPW(DBAS400, DBData, DBDataTran, DBDataRead, ChiaveTask, CodiceTask, Libreria, TipoElemento, CodElementoAS) Then Throw New Exception("er_Pelletteria_ImportazioneElementiASPW_" & CodElementoAS)
            DBDataTran.Commit()
            DBData.Close()
            DBAS400.Close()
            DBDataRead.Close()
            Esito = True
        Catch ex As Exception
            Utility.LogRecord(ex, CodiceTask)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Console.WriteLine(ex.Message)
            ' With ChiaveTask 0 the process waits for a console line after an error, so the
            ' message stays on screen; any other value goes on without waiting.
            If ChiaveTask = 0 Then Console.ReadLine()
            Esito = False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
            If DBAS400.State <> ConnectionState.Closed Then DBAS400.Close()
        End Try
        Return Esito
    End Function

    ''' <summary>
    ''' For callers that already hold open connections: it starts and ends its own transaction on
    ''' DBData but never opens or closes a connection.
    ''' </summary>
    Public Function Pelletteria_ImportazioneElementiASPW(ByRef DBAS400 As OdbcConnection, ByRef DBData As OdbcConnection, ByRef dbDataRead As OdbcConnection, ChiaveTask As Integer, CodiceTask As String, Libreria As String, TipoElemento As String, CodElementoAS As String) As Boolean
        Dim Esito As Boolean
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBDataTran = DBData.BeginTransaction
            If Not Pelletteria_ImportazioneElementiASPW(DBAS400, DBData, DBDataTran, dbDataRead, ChiaveTask, CodiceTask, Libreria, TipoElemento, CodElementoAS) Then Throw New Exception("er_Pelletteria_ImportazioneElementiASPW_" & CodElementoAS)
            DBDataTran.Commit()
            Esito = True
        Catch ex As Exception
            Utility.LogRecord(ex, CodiceTask)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Console.WriteLine(ex.Message)
            If ChiaveTask = 0 Then Console.ReadLine()
            Esito = False
        End Try
        Return Esito
    End Function

    ''' <summary>
    ''' Imports one customer or supplier inside the caller's transaction. It looks for an existing
    ''' an_enti row by a built code and the type. It then reads the BANA10 rows for CodElementoAS
    ''' from the Libreria schema and, for each row, updates the existing element or inserts a new
    ''' one. A blank CodElementoAS does nothing and returns True.
    ''' </summary>
    Public Function Pelletteria_ImportazioneElementiASPW(ByRef DBAS400 As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef dbDataRead As OdbcConnection, ChiaveTask As Integer, CodiceTask As String, Libreria As String, TipoElemento As String, CodElementoAS As String) As Boolean
        Dim Esito As Boolean
        Try
            Dim StrSql As String = ""
            Dim DBCommand As OdbcCommand = Nothing
            Dim FunzElementi As New FunzioniElementi(Login)
            If Trim(CodElementoAS) <> "" Then
                Dim CodElementoPW As String = ""
                Dim CodiceCercato As String = ""
                StrSql = "SELECT CODICE FROM an_enti WHERE"
                ' The code searched is a prefix letter plus the source code left-padded with zeros
                ' to six characters; for example, CLIENTE with "123" gives "C000123", and longer
                ' codes keep their length. Any other TipoElemento leaves CodiceCercato empty and
                ' adds no CODICE parameter.
                Select Case TipoElemento
                    Case "CLIENTE"
                        StrSql = StrSql & "  CODICE=?"
                        CodiceCercato = "C" & CodElementoAS.ToString.PadLeft(6, "0"c)
                    Case "FORNITORE"
                        StrSql = StrSql & "  CODICE=?"
                        CodiceCercato = "F" & CodElementoAS.ToString.PadLeft(6, "0"c)
                End Select
                StrSql = StrSql & " AND TIPO=?"
                DBCommand = New OdbcCommand(StrSql, DBData, DBDataTran)
                If CodiceCercato <> "" Then DBCommand.Parameters.AddWithValue("?", CodiceCercato)
                DBCommand.Parameters.AddWithValue("?", TipoElemento)
                ' ExecuteScalar returns the first CODICE found. Nothing or DBNull leaves
                ' CodElementoPW empty, and that selects the insert path below.
                Dim Valore As Object = DBCommand.ExecuteScalar
                If Valore IsNot Nothing AndAlso Valore IsNot DBNull.Value Then CodElementoPW = CStr(Valore)
                ' The match uses the trimmed ABCFCD, so CodElementoAS is compared without padding.
                StrSql = "SELECT * FROM " & Libreria & ".BANA10 WHERE TRIM(ABCFCD)=?"
                DBCommand = New OdbcCommand(StrSql, DBAS400)
                DBCommand.Parameters.AddWithValue("?", CodElementoAS)
                Dim DBAdapter As New OdbcDataAdapter(DBCommand)
                Dim DBTable As New DataTable
                DBAdapter.Fill(DBTable)
                Dim DBRead As IDataReader = DBTable.CreateDataReader
                While DBRead.Read
                    ' Once one row has been inserted, CodElementoPW is set. Any further BANA10 row
                    ' for the same code then takes the update path instead of inserting again.
                    If CodElementoPW <> "" Then
                        If Not Pelletteria_ImportazioneClientiASPW_Modifica(DBAS400, DBData, DBDataTran, dbDataRead, DBRead, ChiaveTask, CodiceTask, Libreria, TipoElemento, CodElementoAS, CodElementoPW) Then Throw New Exception("er_Pelletteria_ImportazioneClientiASPW_Modifica_" & CodElementoAS)
                    Else
                        Select Case TipoElemento
                            Case "CLIENTE"
                                ' Built the same way as the lookup code above, so the lookup finds
                                ' an inserted element on the next import.
                                CodElementoPW = "C" & CodElementoAS.ToString.PadLeft(6, "0"c)
                            Case "FORNITORE"
                                CodElementoPW = "F" & CodElementoAS.ToString.PadLeft(6, "0"c)
                        End Select
                        If Not Pelletteria_ImportazioneElementiASPW_Inserisci(DBAS400, DBData, DBDataTran, dbDataRead, DBRead, ChiaveTask, CodiceTask, Libreria, TipoElemento, CodElementoAS, CodElementoPW) Then Throw New Exception("er_Pelletteria_ImportazioneElementiASPW_Inserisci_" & CodElementoAS)
                    End If
                End While
                DBRead.Close()
            End If
            Esito = True
        Catch ex As Exception
            Utility.LogRecord(ex, CodiceTask)
            Console.WriteLine(ex.Message)
            If ChiaveTask = 0 Then Console.ReadLine()
            Esito = False
        End Try
        Return Esito
    End Function

    ''' <summary>
    ''' Creates the local element and one address from the current BANA10 row. The name is ABRGSC
    ''' and ABRGSA joined by a space, and ABPIVA and ABCDFS go in as trimmed text. The address
    ''' insert counts as successful only when it returns a value greater than zero.
    ''' </summary>
    Private Function Pelletteria_ImportazioneElementiASPW_Inserisci(ByRef DBAS400 As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef dbDataRead As OdbcConnection, ByRef DBRead As IDataReader, ChiaveTask As Integer, CodiceTask As String, Libreria As String, TipoElemento As String, CodEleAS As String, CodElePW As String) As Boolean
        Dim Esito As Boolean
        Try
            Dim FunzAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim FunzElementi As New FunzioniElementi(Login)
            Dim TipoPersona As String = "G"
            ' ABPRFG "S" maps to person type "F"; any other value, blank included, keeps "G".
            If (DBRead("ABPRFG") & "").trim = "S" Then TipoPersona = "F"
            If Not FunzElementi.InserisciElemento(DBData, DBDataTran, CodElePW, TipoElemento, CodEleAS, CodElePW, (DBRead("ABRGSC") & "").trim & " " & (DBRead("ABRGSA") & "").trim, (DBRead("ABPIVA") & "").trim, (DBRead("ABCDFS") & "").trim, TipoPersona, "IT", 82, "", "EUR", "", CodElePW, "", "", "", "", "", "", "", CStr(DBRead("ABANNU")), "", "") Then Throw New Exception("er_InserisciElemento_" & CodElePW)
            If Not (FunzElementi.InserisciIndirizzo(DBData, DBDataTran, CodElePW, "", (DBRead("ABINDR") & "").trim, "", (DBRead("ABLCLT") & "").ToString.Trim, (DBRead("ABPRVN") & "").ToString.Trim, (DBRead("ABCAP") & "").ToString.Trim, CStr(82), "", "", "", "", "S", "", "", "", "", "", "", FunzioniElementi.PrenotazioneSpedizione.Nessuna, "") > 0) Then Throw New Exception("er_InserisciIndirizzo_" & CodElePW)
            Esito = True
        Catch ex As Exception
            Utility.LogRecord(ex, CodiceTask)
            Console.WriteLine(ex.Message)
            If ChiaveTask = 0 Then Console.ReadLine()
            Esito = False
        End Try
        Return Esito
    End Function

    ''' <summary>
    ''' Updates an existing element from the current BANA10 row, then brings its address and its
    ''' cancelled state in line with the source. Element fields are built as in the insert path. The
    ''' address updated is the lowest CODICE in an_enti_indi with PREDEFINITO='S' for this element
    ''' whose DITTA is null, empty or Login.Azienda. If there is none, an address is inserted
    ''' instead.
    ''' </summary>
    Private Function Pelletteria_ImportazioneClientiASPW_Modifica(ByRef DBAS400 As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef dbDataRead As OdbcConnection, ByRef DBRead As IDataReader, ChiaveTask As Integer, CodiceTask As String, Libreria As String, TipoElemento As String, CodEleAS As String, CodElePW As String) As Boolean
        Dim Esito As Boolean
        Try
            Dim FunzAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim FunzElementi As New FunzioniElementi(Login)
            Dim TipoPersona As String = "G"
            If (DBRead("ABPRFG") & "").trim = "S" Then TipoPersona = "F"
            If Not FunzElementi.ModificaElemento(DBData, DBDataTran, CodElePW, TipoElemento, (DBRead("ABRGSC") & "").trim & " " & (DBRead("ABRGSA") & "").trim, (DBRead("ABPIVA") & "").trim, (DBRead("ABCDFS") & "").trim, TipoPersona, "IT", 82, "", "EUR", "", "", "", "") Then Throw New Exception("er_ModificaElemento_" & CodElePW)
            Dim CodIndirizzo As Integer = 0
            Dim StrSql As String = "SELECT CODICE FROM an_enti_indi WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            StrSql = StrSql & "  AND ELEMENTO=? AND PREDEFINITO='S'"
            StrSql &= " ORDER BY CODICE"
            Dim DBCommand As New OdbcCommand(StrSql, DBData, DBDataTran)
            DBCommand.Parameters.AddWithValue("?", Login.Azienda)
            DBCommand.Parameters.AddWithValue("?", CodElePW)
            Dim Valore As Object = DBCommand.ExecuteScalar
            ' CODICE is parsed as an integer, and a zero or a missing row sends control to the
            ' insert branch.
            If Valore IsNot Nothing AndAlso Valore IsNot DBNull.Value Then CodIndirizzo = Integer.Parse(CStr(Valore))
            If CodIndirizzo > 0 Then
                If Not FunzElementi.ModificaIndirizzo(DBData, DBDataTran, CStr(CodIndirizzo), "", (DBRead("ABINDR") & "").trim, "", (DBRead("ABLCLT") & "").ToString.Trim, (DBRead("ABPRVN") & "").ToString.Trim, (DBRead("ABCAP") & "").ToString.Trim, CStr(82), "", "", "", "", "", "", "", "", "", "", FunzioniElementi.PrenotazioneSpedizione.Nessuna, "", "an_enti_indi", Nothing, Nothing, Nothing) Then Throw New Exception("er_ModificaIndirizzo_" & CodElePW)
            Else
                If Not (FunzElementi.InserisciIndirizzo(DBData, DBDataTran, CodElePW, "", (DBRead("ABINDR") & "").trim, "", (DBRead("ABLCLT") & "").ToString.Trim, (DBRead("ABPRVN") & "").ToString.Trim, (DBRead("ABCAP") & "").ToString.Trim, CStr(82), "", "", "", "", "S", "", "", "", "", "", "", FunzioniElementi.PrenotazioneSpedizione.Nessuna, "") > 0) Then Throw New Exception("er_InserisciIndirizzo_" & CodElePW)
            End If
            ' A blank ABANNU restores the element and any other value cancels it, so the local
            ' state follows the source on every import.
            If (DBRead("ABANNU") & "").trim = "" Then
                If Not FunzElementi.RipristinaElemento(DBData, DBDataTran, CodElePW, TipoElemento) Then Throw New Exception("er_RipristinaElemento_" & CodElePW)
            Else
                If Not FunzElementi.AnnullaElemento(DBData, DBDataTran, CodElePW, TipoElemento) Then Throw New Exception("er_AnnullaElemento_" & CodElePW)
            End If
            Esito = True
        Catch ex As Exception
            Utility.LogRecord(ex, CodiceTask)
            Console.WriteLine(ex.Message)
            If ChiaveTask = 0 Then Console.ReadLine()
            Esito = False
        End Try
        Return Esito
    End Function

#End Region

#Region "Torravex"

    ''' <summary>
    ''' Plain value holder whose strings default to Nothing and numbers to 0; no code in this class
    ''' reads or writes it.
    ''' </summary>
    Public Structure CodiceAltProdTorravex
        Public Stato As String
        Public CodClie As String
        Public CodProd As String
        Public CodAlternativo As String
        Public QtaDaMov As Integer
        Public DataUltAgg As Integer
        Public QtaPzConf As Integer
        Public Valore As Decimal
    End Structure

#End Region

#Region "Miritro"

    ''' <summary>
    ''' Underlying values follow declaration order from 0 (NoErrori = 0 through BollaDuplicata = 6),
    ''' so adding a member in the middle shifts the values of those after it.
    ''' </summary>
    Public Enum EsitoImportBtSys
        NoErrori
        Corretto
        MovimentazioneBloccata
        ConErrori
        Importato
        BollaGiaImportata
        BollaDuplicata
    End Enum

    ''' <summary>
    ''' Values run from NoErrori = 0 to Duplicato = 4 in declaration order, under the same rule.
    ''' </summary>
    Public Enum EsitoImportBtSysCicliProduz
        NoErrori
        Corretto
        ConErrori
        Importato
        Duplicato
    End Enum

    ''' <summary>
    ''' Row data holder with a Decimal Quantita; nothing in this class fills it.
    ''' </summary>
    Public Structure BTSYS_RigaDaIns
        Public CodProd As String
        Public DescProd As String
        Public UM As String
        Public Tipo As String
        Public Quantita As Decimal
        Public Nota As String
    End Structure

#End Region

#Region "Dordavio - Air"

    ''' <summary>
    ''' Each descriptive field sits next to a Boolean flag, and nothing here sets those flags. As a
    ''' Structure it copies by value, but Contatti holds an ArrayList reference, so copies share the
    ''' same list.
    ''' </summary>
    Public Structure Dordavio_Cliente
        Public ClienteFatturazione As String
        Public ClienteSpedizione As String

        ''<summary>
        ''Descrizione del cliente corrente
        ''</summary>
        Public Descrizione As String
        Public DescrizioneVariata As Boolean

        ''<summary>
        ''Indirizzo del cliente corrente
        ''</summary>
        Public Indirizzo As String
        Public IndirizzoVariato As Boolean

        ''<summary>
        ''Citta del cliente corrente
        ''</summary>
        Public Citta As String
        Public CittaVariata As Boolean

        ''<summary>
        ''Provincia del cliente corrente
        ''</summary>
        Public Provincia As String
        Public ProvinciaVariata As Boolean

        ''<summary>
        ''Telefono del cliente corrente
        ''</summary>
        Public Telefono As String
        Public TelefonoVariato As Boolean

        ''<summary>
        ''Contatto del cliente
        ''</summary>
        Public Contatti As ArrayList
        Public Eliminato As Boolean

    End Structure


    ''' <summary>
    ''' Value holder; Formula is kept as text and no code in this class evaluates it.
    ''' </summary>
    Public Structure Air_DatiCalcolo
        Public Formato As String
        Public Diametro As String
        Public CoeffIng As Decimal
        Public Um As String
        Public UmAlt As String
        Public UmLun As String
        Public Formula As String
        Public Ordine As Integer
    End Structure

    Public Structure Air_DatiMisure
        Public CodProdotto As String
        Public Dim_Lunghezza As Decimal
        Public Dim_Larghezza As Decimal
        Public Dim_Altezza As Decimal
        Public Volume As Decimal
        Public VolumeIng As Decimal
        Public AreaIng As Decimal
        Public Peso As Decimal
        Public PesoConai As Decimal
        ''' <summary>
        ''' Hashtable is a reference type, so copies of Air_DatiMisure share one table; it stays
        ''' Nothing until assigned.
        ''' </summary>
        Public HashUmVal As Hashtable
    End Structure

#End Region

End Class
