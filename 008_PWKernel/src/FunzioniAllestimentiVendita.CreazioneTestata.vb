' Creates and queries sale-preparation headers stored in dt_allven_head, always limited to rows
' whose DITTA is null, empty or equal to Login.Azienda. Most operations come as a chain of
' overloads. The version without a connection opens its own from Login.DBAziendaString (adding a
' transaction for writes), hands off to the version that takes a connection and an optional
' transaction, then commits or rolls back and closes the connection in Finally. Creating a header
' runs, inside one transaction, the optional route counter, the customer default for BlkDDTInFat,
' the raw INSERT, and finally the copy of notes from the sale reason and from the customer. Each
' method catches its own exceptions, logs them through Utility.LogRecord with Login.Utente, and
' reports failure through its return value (Nothing, False or -1) rather than by throwing.
Imports System.Web
Imports Ionic.Zip
Imports System.IO
Imports System.Data.Common
Imports System.Data.Odbc
Imports System.Data
Imports TelnoVan
Imports System.Security.Cryptography
Imports System.Security
Imports PWPasswordManager

Partial Public Class FunzioniAllestimentiVendita

#Region "gestione testata"

    ''' <summary>
    ''' Restituisce la lista delle testate degli allestimenti vendita disponibili all'utente connesso e che non sono stati bollettati
    ''' </summary>
    ''' <returns>Ritorna oggetto List(Of TestataAllestimentoVendita)</returns>
    Public Function RecuperaAllestimentiVenditaAperti(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction) As List(Of TestataAllestimentoVendita)

        Try

            ' The list is created before the query, so a query with no matching rows still returns
            ' an empty list rather than Nothing.
            Dim retList As New List(Of TestataAllestimentoVendita)

            ' Only headers with a null or empty STATO are selected. Rows whose
            ' AVANZAMENTOBOLLETTAZIONE is 'C' are skipped, and rows where that column is NULL also
            ' drop out, because a comparison against NULL is never true in SQL.
            Dim sSQL As String = "SELECT * FROM dt_allven_head WHERE"
            sSQL &= " (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            sSQL &= " AND AVANZAMENTOBOLLETTAZIONE <> 'C'"

            Dim DBCommand As Odbc.OdbcCommand = Nothing
            ' With a Nothing transaction the query runs on its own. When a transaction is passed
            ' it must belong to DBdata, because ADO.NET requires a command on a connection with a
            ' pending local transaction to be enlisted in it.
            If DBdataTran Is Nothing Then
                DBCommand = New Odbc.OdbcCommand(sSQL, DBdata)
            Else
                DBCommand = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            ' ODBC binds the ? markers by position, so the @DITTA name is only a label. Appending
            ' an empty string turns a Nothing company into '', so the bound value is never a null
            ' reference.
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim DbDataAdapter As New Odbc.OdbcDataAdapter(DBCommand)
            Dim DbTable As New DataTable
            ' Fill loads every matching row into memory in one step. If DBdata is closed, the
            ' adapter opens it and closes it again, leaving the connection in the state it found
            ' it.
            DbDataAdapter.Fill(DbTable)

            ' Each row is converted by RiempiStrutturaTestataAllestimentoVendita, which receives
            ' the enumerator at its current position. Rows are added in the order the database
            ' returns them, because the query has no ORDER BY.
            Dim RowsEnum As IEnumerator = DbTable.Rows.GetEnumerator
            While RowsEnum.MoveNext
                retList.Add(RiempiStrutturaTestataAllestimentoVendita(CType(RowsEnum, IEnumerator(Of DataRow))))
            End While

            Return retList

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' Nothing signals a failure that has already been logged, so callers must tell it
            ' apart from an empty list.
            Return Nothing

        End Try

    End Function


    ''' <summary>
    ''' Controlla se il numero dell'allestimento indicato esiste già (La chiave è opzionale, esclude dall'estrazione l'allestimento stesso)
    ''' </summary>
    ''' <returns></returns>
    Public Function ControllaNumeroAllestimentoVenditaUnivoco(ByVal NumeroAllestimento As String, ByVal KAllestimento As Integer) As Boolean

        ' This overload owns its connection: it is opened here and released by the Finally block
        ' on every path.
        Dim DBData As New Odbc.OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Hands off to the overload without a transaction. A duplicate number and a failed
            ' query both come back as False, and both are turned into the same exception so the
            ' catch logs them under one code.
            If Not ControllaNumeroAllestimentoVenditaUnivoco(DBData, NumeroAllestimento, KAllestimento) Then

                ' The exception only feeds the log entry; the caller still receives False.
                Throw New Exception("er_ControllaNumeroAllestimentoVenditaUnivoco")

            Else

                DBData.Close()
                Return True

            End If

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally

            ' The Finally block also runs after the Return above, so the state check avoids a
            ' second Close and still closes the connection left open when an exception was thrown.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()

        End Try

    End Function


    ''' <summary>
    ''' Controlla se il numero dell'allestimentoindicato esiste già (La chiave è opzionale, esclude dall'estrazione l'allestimento stesso)
    ''' </summary>
    ''' <returns></returns>
    Public Function ControllaNumeroAllestimentoVenditaUnivoco(ByRef DBdata As Odbc.OdbcConnection, ByVal NumeroAllestimento As String, ByVal KAllestimento As Integer) As Boolean

        Try

            ' Passing Nothing as the transaction makes the check run on DBdata without enlisting
            ' in any transaction.
            Return ControllaNumeroAllestimentoVenditaUnivoco(DBdata, Nothing, NumeroAllestimento, KAllestimento)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function


    ''' <summary>
    ''' Controlla se il numero dell'allestimento indicato esiste già (La chiave è opzionale, esclude dall'estrazione l'allestimento stesso)
    ''' </summary>
    ''' <returns></returns>
    Public Function ControllaNumeroAllestimentoVenditaUnivoco(ByRef DBdata As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal NumeroAllestimento As String, ByVal KAllestimento As Integer) As Boolean

        Try

            ' An empty number is never reported as unique, so a blank number is rejected just like
            ' a duplicate.
            If NumeroAllestimento = "" Then Return False

            ' Looks for headers of the same company that carry the same number and have a null or
            ' empty STATO. A number held only by rows with a non-empty STATO therefore does not
            ' count as a duplicate.
            Dim sSQL As String = "SELECT NUMEROALLESTIMENTO FROM dt_allven_head"
            sSQL &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            sSQL &= " AND NUMEROALLESTIMENTO=?"

            ' For an Integer, comparing with Nothing is the same as comparing with 0, so a key of
            ' 0 means no exclusion. Any other key is appended as a literal to skip the header
            ' being edited: for example, 57 adds " AND CHIAVE<>57", so a header can keep its own
            ' number.
            If Not KAllestimento = Nothing Then sSQL &= " AND CHIAVE<>" & KAllestimento

            Dim DBCommand As Odbc.OdbcCommand = Nothing
            If DBDataTran IsNot Nothing Then
                DBCommand = New Odbc.OdbcCommand(sSQL, DBdata, DBDataTran)
            Else
                DBCommand = New Odbc.OdbcCommand(sSQL, DBdata)
            End If
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            DBCommand.Parameters.AddWithValue("@NUMEROALLESTIMENTO", NumeroAllestimento)

            ' ExecuteScalar returns the first column of the first row, or Nothing when no row
            ' matches. Concatenating with "" turns Nothing into an empty string, so True means no
            ' other active header of the company holds this number.
            Return (DBCommand.ExecuteScalar & "").Trim = ""

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' Errors also return False, so a caller cannot tell a failed query from a duplicate
            ' number.
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Controlla se ci sono allestimenti intestati all'elemento indicato e in stato Aperto
    ''' </summary>
    ''' <returns></returns>
    Public Function ControllaPresenzaAllestimentiApertiDaElemento(ByVal CodiceElemento As String) As Boolean

        ' This overload owns its connection, opened here and closed either explicitly after the
        ' count or by the Finally guard.
        Dim DBData As New Odbc.OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' The count runs without a transaction, so it only sees data that is visible outside
            ' any open transaction on this connection.
            Dim retValue As Boolean = ControllaPresenzaAllestimentiApertiDaElemento(DBData, Nothing, CodiceElemento)
            DBData.Close()

            Return retValue

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' On error the method answers that no open headers exist.
            Return False

        Finally

            If DBData.State <> ConnectionState.Closed Then DBData.Close()

        End Try

    End Function


    ''' <summary>
    ''' Controlla se ci sono allestimenti intestati all'elemento indicato e in stato Aperto
    ''' </summary>
    ''' <returns></returns>
    Public Function ControllaPresenzaAllestimentiApertiDaElemento(ByRef DBData As Odbc.OdbcConnection, ByVal CodiceElemento As String) As Boolean

        Try

            ' Adds Nothing as the transaction and otherwise passes the arguments through
            ' unchanged.
            Return ControllaPresenzaAllestimentiApertiDaElemento(DBData, Nothing, CodiceElemento)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function


    ''' <summary>
    ''' Controlla se ci sono allestimenti intestati all'elemento indicato e in stato Aperto
    ''' </summary>
    ''' <returns></returns>
    Public Function ControllaPresenzaAllestimentiApertiDaElemento(ByRef DBdata As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal CodiceElemento As String) As Boolean

        Try

            ' Counts the company's headers with a null or empty STATO whose INTESTATARIO equals
            ' the given code, leaving out those whose AVANZAMENTOBOLLETTAZIONE is 'C' (or NULL,
            ' under SQL comparison rules).
            Dim sSQL As String = "SELECT COUNT(*) FROM dt_allven_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            sSQL &= " AND INTESTATARIO = ? AND AVANZAMENTOBOLLETTAZIONE <> 'C'"

            Dim DBCommand As Odbc.OdbcCommand = Nothing
            If DBDataTran IsNot Nothing Then
                DBCommand = New Odbc.OdbcCommand(sSQL, DBdata, DBDataTran)
            Else
                DBCommand = New Odbc.OdbcCommand(sSQL, DBdata)
            End If
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' A Nothing code becomes '' and then matches only headers with an empty INTESTATARIO.
            DBCommand.Parameters.AddWithValue("@INTESTATARIO", CodiceElemento & "")

            ' COUNT(*) always produces exactly one row, so ExecuteScalar returns a number. The
            ' late-bound comparison with 0 gives True for a count of 2 and False for a count of 0.
            Return DBCommand.ExecuteScalar > 0

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Programma di inserimento della testata di un Allestimento Vendita
    ''' </summary>
    ''' <returns>Restituisce la chiave del nuovo allestimento vendita se l'operazione va a buon fine, un valore minore o uguale a 0 (zero) in caso di errore</returns>
    Public Function CreaTestataAllestimentoVendita(ByVal NumeroAllestimento As String _
                                                  , ByVal DataAllestimento As Integer _
                                                  , ByVal Intestatario As String _
                                                  , ByVal ClienteFatturazione As String _
                                                  , ByVal IndirizzoAlternativo As String _
                                                  , ByVal CausaleVendita As String _
                                                  , ByVal ModalitaPagamento As String _
                                                  , ByVal DataConsegna As Integer _
                                                  , ByVal Valuta As String _
                                                  , ByVal Magazzino As String _
                                                  , ByVal ModalitaConsegna As String _
                                                  , ByVal ModalitaSpedizione As String _
                                                  , ByVal Vettore As String _
                                                  , ByVal TipoSped As String _
                                                  , ByVal ScontoPagamento As Decimal _
                                                  , ByVal DataOraSpedizione As Date _
                                                  , ByVal DettagliRitiro As String _
                                                  , ByVal AspettoBeni1 As String _
                                                  , ByVal AspettoBeni2 As String _
                                                  , ByVal VettoreCalcolato As TelnoVan.TelnoVan.VettoreCalcolato _
                                                  , ByVal ColliSfusi As Decimal _
                                                  , ByVal Pallet As Decimal _
                                                  , ByVal TotaleColli As Decimal _
                                                  , ByVal PesoNetto As Decimal _
                                                  , ByVal PesoLordo As Decimal _
                                                  , ByVal PesoPallet As Decimal _
                                                  , ByVal VolumeEffettivo As Decimal _
                                                  , ByVal PalletTeorici As Integer _
                                                  , ByVal CalcolaDefaultBlocchi As Boolean _
                                                  , ByVal BlkDDTInFat As TelnoVan.TelnoVan.TipoBloccoMov _
                                                  ) As Integer

        ' This overload owns both the connection and the transaction. The header insert and every
        ' note insert share one transaction, so a failure at any step leaves no partial header
        ' behind.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' Hands all the work to the overload that takes the connection. That overload catches
            ' its own errors and returns -1, so success is judged only from the returned key.
            Dim retVal As Integer = CreaTestataAllestimentoVendita(DBData, DBDataTran, _
                                                                  NumeroAllestimento, _
                                                                  DataAllestimento, _
                                                                  Intestatario, _
                                                                  ClienteFatturazione, _
                                                                  IndirizzoAlternativo, _
                                                                  CausaleVendita, _
                                                                  ModalitaPagamento, _
                                                                  DataConsegna, _
                                                                  Valuta, _
                                                                  Magazzino, _
                                                                  ModalitaConsegna, _
                                                                  ModalitaSpedizione, _
                                                                  Vettore, _
                                                                  TipoSped, _
                                                                  ScontoPagamento, _
                                                                  DataOraSpedizione, _
                                                                  DettagliRitiro, _
                                                                  AspettoBeni1, _
                                                                  AspettoBeni2, _
                                                                  VettoreCalcolato, _
                                                                  ColliSfusi, _
                                                                  Pallet, _
                                                                  TotaleColli, _
                                                                  PesoNetto, _
                                                                  PesoLordo, _
                                                                  PesoPallet, _
                                                                  VolumeEffettivo, _
                                                                  PalletTeorici, _
                                                                  CalcolaDefaultBlocchi, _
                                                                  BlkDDTInFat _
                                                                  )

            ' A key of 0 or less is turned into an exception so that the catch rolls back
            ' everything the inner call wrote, notes included.
            If retVal <= 0 Then Throw New Exception("er_CreaTestataAllestimentoVendita")

            ' Commit must come before Close, because a transaction still pending when its
            ' connection closes is rolled back.
            DBDataTran.Commit()
            DBData.Close()

            Return retVal

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is Nothing only when opening the connection or BeginTransaction failed,
            ' and in that case there is nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            ' -1 is the failure value documented in the summary; callers must treat any key of 0
            ' or less as an error.
            Return -1

        Finally

            If DBData.State <> ConnectionState.Closed Then DBData.Close()

        End Try

    End Function

    ''' <summary>
    ''' Programma di inserimento della testata di un Allestimento Vendita
    ''' </summary>
    ''' <returns>Restituisce la chiave del nuovo  allestimento vendita se l'operazione va a buon fine, un valore minore o uguale a 0 (zero) in caso di errore</returns>
    Public Function CreaTestataAllestimentoVendita(ByRef DBdata As Odbc.OdbcConnection _
                                           , ByRef DBdataTran As Odbc.OdbcTransaction _
                                           , ByVal NumeroAllestimento As String _
                                           , ByVal DataAllestimento As Integer _
                                           , ByVal Intestatario As String _
                                           , ByVal ClienteFatturazione As String _
                                           , ByVal IndirizzoAlternativo As String _
                                           , ByVal CausaleVendita As String _
                                           , ByVal ModalitaPagamento As String _
                                           , ByVal DataConsegna As Integer _
                                           , ByVal Valuta As String _
                                           , ByVal Magazzino As String _
                                           , ByVal ModalitaConsegna As String _
                                           , ByVal ModalitaSpedizione As String _
                                           , ByVal Vettore As String _
                                           , ByVal TipoSped As String _
                                           , ByVal ScontoPagamento As Decimal _
                                           , ByVal DataOraSpedizione As Date _
                                           , ByVal DettagliRitiro As String _
                                           , ByVal AspettoBeni1 As String _
                                           , ByVal AspettoBeni2 As String _
                                           , ByVal VettoreCalcolato As TelnoVan.TelnoVan.VettoreCalcolato _
                                           , ByVal ColliSfusi As Decimal _
                                           , ByVal Pallet As Decimal _
                                           , ByVal TotaleColli As Decimal _
                                           , ByVal PesoNetto As Decimal _
                                           , ByVal PesoLordo As Decimal _
                                           , ByVal PesoPallet As Decimal _
                                           , ByVal VolumeEffettivo As Decimal _
                                           , ByVal PalletTeorici As Integer _
                                           , ByVal CalcolaDefaultBlocchi As Boolean _
                                           , ByVal BlkDDTInFat As TelnoVan.TelnoVan.TipoBloccoMov _
                                           ) As Integer

        ' The steps run in a fixed order. The route number is drawn first because it is stored in
        ' ROTTA by the insert. The customer default for the block is applied next, and the notes
        ' come last because each one needs the key of the newly inserted header.
        Try

            'ISTANZIO UNA CLASSE PER POTER "LAVORARE" SULLE NOTE DELL'ALLESTIMENTO
            Dim FunzElem As New FunzioniElementi(Login)
            'ISTANZIO LA CLASSE PER LUSO DEI CONTATORI
            Dim FunzioniPW As New FunzioniPegasoWeb(Login)
            'CARICO I PARAMETRI DEL MODULO
            Dim ParamModulo As Dictionary(Of String, String) = Utility.GetParameters("GestioneAllestimentiVendita", "", True)
            ' Stays empty unless the route module is active for Login.Azienda, and is written to
            ' ROTTA as an empty string in that case.
            Dim NumDoc_Rotta As String = ""

            'SE STATO ATTIVATO IL MODULO OPZIONALE DELLE ROTTE RECUPERO IL NUM DOC DA CONTATORE
            If FunzioniPW.ControllaUtilizzoModulo("GestioneRotte", "", "", Login.Azienda) Then

                'RECUPERO LA CONFIGURAZIONE DEI DOCUMENTI x I CONTATORI
                Dim ConfigCodiciContatori As ArrayList = FunzioniPW.recuperaConfCodici(DBdata, DBdataTran, "ROTTA", "ROTTA", Nothing)
                'RECUPERO IL PROSSIMO NUM DOC
                NumDoc_Rotta = FunzioniPW.calcolaNumDoc_Contatore(DBdata, DBdataTran, ConfigCodiciContatori, CInt(Date.Now.ToString("yyyy")), True)
                ' The next route number is computed from the counter configuration for the year
                ' read from the system clock. An empty result stops the creation before anything
                ' is inserted. SettaContatoreNumeroDoc then records the number using the same
                ' connection and transaction.
                If (NumDoc_Rotta & "").Trim = "" Then Throw New Exception("er_calcolaNumDoc_Contatore_ROTTA")
                'IMPOSTO IL CONTATORE
                If Not FunzioniPW.SettaContatoreNumeroDoc(DBdata, DBdataTran, NumDoc_Rotta, CInt(Date.Now.ToString("yyyy")), ConfigCodiciContatori) Then Throw New Exception("er_SettaContatoreNumeroDoc_ROTTA")

            End If

            'RECUPERO I DEFAULT DAL CLIENTE E LI PASSO AL DATABASE
            If CalcolaDefaultBlocchi Then
                ' Runs only when CalcolaDefaultBlocchi is True. The caller's BlkDDTInFat is then
                ' replaced with a value taken from the customer's master data, read within the
                ' same transaction; when the flag is False, the passed value is stored unchanged.
                Dim AnagraficaElementi As FunzioniElementi.AnagraficaElementi = FunzElem.PrelevaAnagraficaElementi(DBdata, DBdataTran, Intestatario, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                ' A customer whose record comes back without a code stops the creation, and the
                ' message carries the requested code into the log.
                If (AnagraficaElementi.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi " & Intestatario)
                ' If the financial attributes have no positive Codice, the block is forced to 0.
                ' Otherwise it is copied from their BlkDDTinFat.
                If Not AnagraficaElementi.AttributiFinanziari.Codice > 0 Then
                    BlkDDTInFat = 0
                Else
                    BlkDDTInFat = AnagraficaElementi.AttributiFinanziari.BlkDDTinFat
                End If

            End If

            'ESEGUO L'INSERIMENTO SUL DATABSE
            Dim NuovaChiave As Integer = InserisciTestataAllestimentoVendita_Dati(DBdata, DBdataTran, NumeroAllestimento, DataAllestimento, Intestatario, ClienteFatturazione, IndirizzoAlternativo, CausaleVendita, ModalitaPagamento, DataConsegna, Valuta, Magazzino, ModalitaConsegna, ModalitaSpedizione, Vettore, TipoSped, ScontoPagamento, VolumeEffettivo, DataOraSpedizione, DettagliRitiro, AspettoBeni1, AspettoBeni2, VettoreCalcolato, Nothing, NumDoc_Rotta, ColliSfusi, Pallet, TotaleColli, PesoNetto, PesoLordo, PesoPallet, PalletTeorici, BlkDDTInFat)
            ' The argument order differs from this method's own: VolumeEffettivo is passed as
            ' TotaleVolume, Nothing (0 for a Decimal) as TotaleVolumeTeorico, and the route number
            ' as Rotta. A key of 0 or less means the insert failed.
            If NuovaChiave <= 0 Then Throw New Exception("er_InserisciTestataAllestimentoVendita_Dati")

            'RIPORTIAMO LE NOTE DI TIPI TESTO PREDEFINITI SULL'ALLESTIMENTO:
            '*****************NOTA DA CAUSALE VENDITA*********************
            Dim FunzAnagrafiche As New FunzioniAnagrafiche(Login)
            ' The sale reason is read only after the header has been inserted. If it is missing,
            ' the method throws and returns -1, and the connection-less overload then rolls back
            ' the insert.
            Dim StCausaleVend As FunzioniAnagrafiche.CausaleVendita = FunzAnagrafiche.RecuperaCausaleVendita(DBdata, DBdataTran, CausaleVendita)
            If StCausaleVend.Codice = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & CausaleVendita)

            Dim Fdocum As New FunzioniDocumentale(Login)
            ' Looks up the document type configured for this sale reason in the ALLVEN context.
            ' The reason's TipoCausale enum is passed as its numeric text, so a value of 2 is sent
            ' as "2".
            Dim TipoDoc As String = Fdocum.RecuperaTipoDoc_DaCausale(DBdata, DBdataTran, _
                                                                     "ALLVEN", _
                                                                     FunzioniAnagrafiche.TipoCausale.Vendita, _
                                                                     CStr(CInt(StCausaleVend.TipoCausale)), _
                                                                     StCausaleVend.Codice _
                                                                     )

            ' A sale reason without a document type stops the creation. Beyond this check, the
            ' returned value is not used.
            If TipoDoc Is Nothing OrElse TipoDoc = "" Then
                Throw New Exception("Er_RecuperaTipoDoc_DaCausale_ALLVEN_" & CausaleVendita)
            Else
                'ESISTE UN TIPO DOC PER QUESTO ALLESTIMENTO:
                'VEDO SE LA CAUSALE VENDITA RIPORTA LE NOTE SU QUESTO TIPO DOCUMENTO

                Dim TipoDocDest As String = "ALLESTIMENTOVENDITA"

                ' The reason's note is copied only when the reason has a non-blank note and its
                ' RiportaNotaSuTipiDoc text contains ALLESTIMENTOVENDITA. IndexOf is a plain
                ' substring test, so a single string can name several document types.
                If Not (StCausaleVend.Codice & "").Trim = "" AndAlso Not (StCausaleVend.Nota & "").Trim = "" Then
                    'LA CAUSALE VENDITA DEFINISCE UNA NOTA: 

                    If Not (StCausaleVend.RiportaNotaSuTipiDoc & "").Trim = "" AndAlso Not StCausaleVend.RiportaNotaSuTipiDoc.IndexOf(TipoDocDest) = -1 Then
                        'LA NOTA SI RIPORTA SUL TIPO DOCUMENTO:

                        Dim AppDDT As Boolean = False
                        ' Each flag tells the copied note which later documents it should also
                        ' reach. Every flag comes from its own substring test on the same
                        ' RiportaNotaSuTipiDoc text.
                        Dim AppPakingL As Boolean = False
                        Dim AppFattV As Boolean = False
                        Dim AppDocTrasp As Boolean = False

                        ' For example, if RiportaNotaSuTipiDoc is "ALLESTIMENTOVENDITA
                        ' DDTVENDITA", only AppDDT becomes True, while the PACKINGLIST,
                        ' FATTURAVENDITA and DOCTRASPORTATORE flags stay False.
                        If Not (StCausaleVend.RiportaNotaSuTipiDoc & "").Trim = "" AndAlso Not StCausaleVend.RiportaNotaSuTipiDoc.IndexOf("DDTVENDITA") = -1 Then
                            AppDDT = True
                        End If

                        If Not (StCausaleVend.RiportaNotaSuTipiDoc & "").Trim = "" AndAlso Not StCausaleVend.RiportaNotaSuTipiDoc.IndexOf("PACKINGLIST") = -1 Then
                            AppPakingL = True
                        End If

                        If Not (StCausaleVend.RiportaNotaSuTipiDoc & "").Trim = "" AndAlso Not StCausaleVend.RiportaNotaSuTipiDoc.IndexOf("FATTURAVENDITA") = -1 Then
                            AppFattV = True
                        End If

                        If Not (StCausaleVend.RiportaNotaSuTipiDoc & "").Trim = "" AndAlso Not StCausaleVend.RiportaNotaSuTipiDoc.IndexOf("DOCTRASPORTATORE") = -1 Then
                            AppDocTrasp = True
                        End If

                        ' The note is attached to the new key in position FONDO, typed as
                        ' RiportataDaCausale and carrying the four flags computed above. A failed
                        ' insert stops the creation.
                        If Not InserisciNotaTestataAllestimentoVendita(DBdata, DBdataTran, NuovaChiave, StCausaleVend.Nota, "FONDO", True, "", Nothing, FunzioniCommenti.TipoNota.RiportataDaCausale, Nothing, AppDDT, AppPakingL, AppFattV, AppDocTrasp) Then Throw New Exception("er_InserisciNotaTestataAllestimentoVendita")

                    End If

                End If

            End If


            'RECUPERO LE NOTE PERMANENTI (TIPOCLIENTE=NOTA)
            Dim ListNote As ArrayList = FunzElem.RecuperaNote(DBdata, DBdataTran, Intestatario, FunzioniCommenti.NoteDaRecuperare.Normali, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, Nothing)

            ' Only customer notes whose TIPIDOCUMENTO code is exactly ALLESTIMENTOVENDITA are
            ' copied, an exact match unlike the substring test used for the sale reason.
            If ListNote.Count > 0 Then
                For Each oNota As FunzioniCommenti.Nota In ListNote
                    'SE LA NOTA HA UN CODICE TIPODOCUMENTO ALLORA LA RIPORTO SULLA TESTATA DELL'ALLESTIMENTO
                    'SE PERO' IL CODICE E' ALLESTIMENTOVENDITA

                    If (oNota.CampiCodice("TIPIDOCUMENTO") & "").trim <> "" AndAlso oNota.CampiCodice("TIPIDOCUMENTO").ToString = "ALLESTIMENTOVENDITA" Then

                        ' The text comes from the note's pa member and is stored in position FONDO
                        ' as RiportataDaElemento, with all four onward flags set to False.
                        If Not InserisciNotaTestataAllestimentoVendita(DBdata, DBdataTran, NuovaChiave, oNota.pa, "FONDO", True, "", Nothing, FunzioniCommenti.TipoNota.RiportataDaElemento, Nothing, False, False, False, False) Then Throw New Exception("er_InserisciNotaTestataallestimentovendita")
                    End If
                Next
            End If

            'RECUPERO LE NOTE DI TIPO COMMERCIALE E LE CARICO SULL'ALLESTIMENTO (FILTRO SULL'ARGOMENTO DELLA NOTA)
            Dim CampoNotaDaEscludere As New Collections.Specialized.StringCollection
            ' This condition string goes to RecuperaNote as its filter collection for the
            ' commercial-note query, in the argument that was Nothing in the earlier call.
            CampoNotaDaEscludere.Add("ARGOMENTONOTA IN ('','SO')")

            ' ListNote is reused here, since the customer notes above have already been copied.
            ListNote = FunzElem.RecuperaNote(DBdata, DBdataTran, Intestatario, FunzioniCommenti.NoteDaRecuperare.Commerciali, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, CampoNotaDaEscludere)

            If ListNote.Count > 0 Then
                For Each DCommNota As FunzioniCommenti.Nota In ListNote
                    ' Of the retrieved notes, only those whose TIPONOTA equals
                    ' TipoNota.Commerciale are considered. The comparison is late-bound against
                    ' the enum value.
                    If DCommNota.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Commerciale Then
                        'se il parametro RiportoNoteCommerciali del modulo è attivo riporto anche le note commerciali sull'allestimento
                        If ParamModulo.ContainsKey("RIPORTONOTECOMMERCIALI") AndAlso If(ParamModulo("RIPORTONOTECOMMERCIALI"), "").Trim() <> "" AndAlso Boolean.Parse(ParamModulo("RIPORTONOTECOMMERCIALI")) Then
                            ' A note is copied only when the module parameter
                            ' RIPORTONOTECOMMERCIALI exists, is not blank and parses as True.
                            ' Boolean.Parse accepts "true" in any letter case but throws on a
                            ' value such as "1", which stops the whole creation. The subject,
                            ' expiry date and note type are copied from the source note.
                            If Not InserisciNotaTestataAllestimentoVendita(DBdata, DBdataTran, NuovaChiave, DCommNota.pa, "FONDO", True, CStr(DCommNota.CampiCodice("ARGOMENTONOTA")), CInt(DCommNota.CampiCodice("DATASCADENZA")), CType(CInt(DCommNota.CampiCodice("TIPONOTA")), FunzioniCommenti.TipoNota), Nothing, False, False, False, False) Then Throw New Exception("er_InserisciNotaCommercialeTestataallestimentovendita")
                        End If

                    End If

                Next
            End If

            'TORNO LA CHIAVE DELLA NUOVA TESTATA 
            Return NuovaChiave

        Catch ex As Exception

            ' Any failure returns -1 without a rollback. Undoing what has already been written is
            ' left to whoever owns the transaction.
            Utility.LogRecord(ex, Login.Utente)
            Return -1

        End Try

    End Function

    ''' <summary>
    ''' Builds and runs the single INSERT for a header, then reads its key back. Most text columns
    ''' are passed through Utility.ValidateString and inlined into the SQL. The session, user,
    ''' program, alternate address, payment, currency, warehouse, shipment type and creator values
    ''' are instead bound as ? parameters. The method returns the new key, or -1 on any error.
    ''' </summary>
    Private Function InserisciTestataAllestimentoVendita_Dati(ByRef DBdata As Odbc.OdbcConnection _
                                                             , ByRef DBdataTran As Odbc.OdbcTransaction _
                                                             , ByVal NumeroAllestimento As String _
                                                             , ByVal DataAllestimento As Integer _
                                                             , ByVal Intestatario As String _
                                                             , ByVal ClienteFatturazione As String _
                                                             , ByVal IndirizzoAlternativo As String _
                                                             , ByVal CausaleVendita As String _
                                                             , ByVal ModalitaPagamento As String _
                                                             , ByVal DataConsegna As Integer _
                                                             , ByVal Valuta As String _
                                                             , ByVal Magazzino As String _
                                                             , ByVal ModalitaConsegna As String _
                                                             , ByVal ModalitaSpedizione As String _
                                                             , ByVal Vettore As String _
                                                             , ByVal TipoSped As String _
                                                             , ByVal ScontoPagamento As Decimal _
                                                             , ByVal TotaleVolume As Decimal _
                                                             , ByVal DataOraSpedizione As Date _
                                                             , ByVal DettagliRitiro As String _
                                                             , ByVal AspettoBeni1 As String _
                                                             , ByVal AspettoBeni2 As String _
                                                             , ByVal VettoreCalcolato As TelnoVan.TelnoVan.VettoreCalcolato _
                                                             , ByVal TotaleVolumeTeorico As Decimal _
                                                             , ByVal Rotta As String _
                                                             , ByVal ColliSfusi As Decimal _
                                                             , ByVal Pallet As Decimal _
                                                             , ByVal TotaleColli As Decimal _
                                                             , ByVal PesoNetto As Decimal _
                                                             , ByVal PesoLordo As Decimal _
                                                             , ByVal PesoPallet As Decimal _
                                                             , ByVal PalletTeorici As Integer _
                                                             , ByVal BlkDDTInFat As TelnoVan.TelnoVan.TipoBloccoMov _
                                                             ) As Integer

        Try

            '*** TESTATA

            Dim sSQL As String = "INSERT INTO dt_allven_head" _
                               & " (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,INTESTATARIO,NUMEROALLESTIMENTO," _
                               & "DATAALLESTIMENTO,CLIENTEFATTURAZIONE,STAMPATO,CAUSALE,INDIRIZZOALTERNATIVO,MODALITAPAGAMENTO,DATACONSEGNA,PESONETTO,PESOLORDO,COLLI,PALLET,PESOPALLET,COLLISFUSI,AVANZAMENTOBOLLETTAZIONE,DATABOLLETTAZIONE,VALUTA,MAGAZZINO,MODALITACONSEGNA,MODALITASPEDIZIONE,VETTORE,CHIAVEDDT,AVANZPRELIEVO,TIPOSPED,UTENTECREAZIONE,DATACREAZIONE,PREPARATOUSER,PREPARATODATA,SCONTOPAGAMENTO,TOTALEVOLUME,DATAORASPEDIZIONE,DETTAGLIRITIRO,ASPETTOESTERIOREDEIBENI1,ASPETTOESTERIOREDEIBENI2,INVIATO,VETTCALC,TOTALEVOLUMETEORICO," _
                               & "ROTTA,PALLETTEORICI,BLKDDTINFAT)"
            ' Lock columns start fixed: INUSE is 0, USERINUSE holds the session id (bound below)
            ' and PRGINUSE is empty. PWDATA comes from the database clock.
            sSQL &= " VALUES(0,?,'',"                                                           'in_use, user_in_use, prg_in_use
            sSQL &= "CURRENT_TIMESTAMP,?,?,"                                                    'pwdata, pwutente, pwprogramma
            ' The company code is inlined after ValidateString. STATO is empty, so the new header
            ' is picked up by the open-header queries above.
            sSQL &= "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.LIKECaseSens) & "',''," 'ditta, stato
            ' The database computes the key at insert time as the highest CHIAVE in the whole
            ' table plus one, or 1 if the table is empty. With keys 4 and 9 present, for example,
            ' the new row gets 10.
            sSQL &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_allven_head AS NEWK)," 'CHIAVE
            sSQL &= "'" & Utility.ValidateString(Intestatario, TelnoVan.TelnoVan.MatchType.LIKECaseSens) & "'," 'INTESTATARIO
            sSQL &= "'" & Utility.ValidateString(NumeroAllestimento, TelnoVan.TelnoVan.MatchType.LIKECaseSens) & "'," 'NUMEROALLESTIMENTO
            ' Integer dates are written unquoted, exactly as received.
            sSQL &= CStr(DataAllestimento) & ","                                            'DATAALLESTIMENTO
            sSQL &= "'" & Utility.ValidateString(ClienteFatturazione, TelnoVan.TelnoVan.MatchType.LIKECaseSens) & "'," 'CLIENTEFATTURAZIONE
            ' STAMPATO starts as the text 'false'.
            sSQL &= "'false',"                                                              'STAMPATO
            sSQL &= "'" & Utility.ValidateString(CausaleVendita, TelnoVan.TelnoVan.MatchType.LIKECaseSens) & "',"       'CAUSALE
            sSQL &= "?,?,"                                                                  'IndirizzoAlternativo,ModalitaPagamento
            sSQL &= CStr(DataConsegna) & ","                                                'DATACONSEGNA
            ' Decimals are rounded to six places, and a comma decimal separator from the current
            ' culture is replaced by a dot so the SQL literal parses. Under an Italian culture,
            ' 12.3456789 becomes "12,345679" and then "12.345679". COLLI takes TotaleColli.
            sSQL &= Math.Round(PesoNetto, 6).ToString.Replace(",", ".") & ","             'PESONETTO
            sSQL &= Math.Round(PesoLordo, 6).ToString.Replace(",", ".") & ","             'PESOLORDO
            sSQL &= Math.Round(TotaleColli, 6).ToString.Replace(",", ".") & ","             'COLLI
            sSQL &= Math.Round(Pallet, 6).ToString.Replace(",", ".") & ","             'PALLET
            sSQL &= Math.Round(PesoPallet, 6).ToString.Replace(",", ".") & ","             'PESOPALLET
            sSQL &= Math.Round(ColliSfusi, 6).ToString.Replace(",", ".") & ","            'COLLISFUSI
            ' New headers start with AVANZAMENTOBOLLETTAZIONE 'N' and DATABOLLETTAZIONE 0, so the
            ' open-header queries, which exclude 'C', count them.
            sSQL &= "'N',0,"                                          'AVANZAMENTOBOLLETTAZIONE,DATABOLLETTAZIONE
            sSQL &= "?,"                                                                    'VALUTA
            sSQL &= "?,"                                                                    'MAGAZZINO
            sSQL &= "'" & Utility.ValidateString(ModalitaConsegna, TelnoVan.TelnoVan.MatchType.LIKECaseSens) & "'," 'MODALITACONSEGNA
            sSQL &= "'" & Utility.ValidateString(ModalitaSpedizione, TelnoVan.TelnoVan.MatchType.LIKECaseSens) & "'," 'MODALITASPEDIZIONE
            ' CHIAVEDDT starts at 0 after the inlined carrier code.
            sSQL &= "'" & Utility.ValidateString(Vettore, TelnoVan.TelnoVan.MatchType.LIKECaseSens) & "',0,"         'VETTORE,CHIAVEDDT
            ' Following the column list, this 0 fills AVANZPRELIEVO.
            sSQL &= CStr(0) & ","                                                           'AVANZAMENTO
            sSQL &= "?,"                                                                    'tipo spedizione
            sSQL &= "?,"                                                                    'UTENTECREAZIONE
            ' DATACREAZIONE comes from the database clock.
            sSQL &= "CURRENT_TIMESTAMP,"
            sSQL &= "?,"                                                                    'PREPARATOUSER
            ' PREPARATODATA is the application server's local date as a yyyyMMdd number, while
            ' DATACREAZIONE uses the database clock, so the two can differ when the clocks
            ' disagree.
            sSQL &= DateTime.Now.ToString("yyyyMMdd") & ","                                 'PREPARATODATA
            sSQL &= Math.Round(ScontoPagamento, 6).ToString.Replace(",", ".") & ","       'ScontoPagamento
            sSQL &= Math.Round(TotaleVolume, 6).ToString.Replace(",", ".") & ","          'totale volume
            'DATAORASPEDIZIONE
            If DataOraSpedizione = #12:00:00 AM# Then
                ' The literal #12:00:00 AM# equals the default Date value, so a shipment time that
                ' was never set is stored as NULL.
                sSQL &= "NULL,"                                                                 ' DataOraSpedizione
            Else
                ' Any other value is written with the invariant culture as 'yyyy-MM-dd HH:mm:ss',
                ' whatever the server's regional settings. A midnight time on a real day still
                ' takes this branch, because only the full default value matches.
                sSQL &= "'" & DataOraSpedizione.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"             ' DataOraSpedizione
            End If
            sSQL &= "'" & Utility.ValidateString(DettagliRitiro, TelnoVan.TelnoVan.MatchType.LIKECaseSens) & "'," 'dettagli ritiro
            sSQL &= "'" & Utility.ValidateString(AspettoBeni1, TelnoVan.TelnoVan.MatchType.LIKECaseSens) & "'," 'aspetto1
            ' INVIATO starts at 0.
            sSQL &= "'" & Utility.ValidateString(AspettoBeni2, TelnoVan.TelnoVan.MatchType.LIKECaseSens) & "',0," 'aspetto2,INVIATO
            ' VettoreCalcolato goes through CBool and then Utility.Convert_BooleanToInt, so the
            ' column receives an integer.
            sSQL &= Utility.Convert_BooleanToInt(CBool(VettoreCalcolato)) & ","
            sSQL &= Math.Round(TotaleVolumeTeorico, 6).ToString.Replace(",", ".") & ","    'totale volume teorico
            ' Rotta is the route number drawn by the caller, or empty when the route module is
            ' off.
            sSQL &= "'" & Utility.ValidateString(Rotta, TelnoVan.TelnoVan.MatchType.LIKECaseSens) & "',"
            sSQL &= CStr(PalletTeorici) & ","
            ' The block is written as the numeric value of the enum.
            sSQL &= CStr(BlkDDTInFat)
            sSQL &= ")"

            ' The command is bound to DBdataTran exactly as the caller passed it.
            Dim DBCommand As New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            ' These parameters must stay in the same order as the ? markers in the VALUES list,
            ' because ODBC binds by position and ignores the @names.
            DBCommand.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            DBCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            DBCommand.Parameters.AddWithValue("@INDIRIZZOALTERNATIVO", IndirizzoAlternativo & "")
            DBCommand.Parameters.AddWithValue("@MODALITAPAGAMENTO", ModalitaPagamento & "")
            DBCommand.Parameters.AddWithValue("@VALUTA", Valuta & "")
            DBCommand.Parameters.AddWithValue("@MAGAZZINO", Magazzino & "")
            DBCommand.Parameters.AddWithValue("@TIPOSPED", TipoSped & "")
            DBCommand.Parameters.AddWithValue("@UTENTECREAZIONE", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("@PREPARATOUSER", Login.Utente & "")
            Dim recordsAffected As Integer = DBCommand.ExecuteNonQuery()

            ' Exactly one inserted row is required; any other count is treated as a failure.
            If recordsAffected <> 1 Then Throw New Exception("er_InserisciTestataAllestimentoVendita_Dati")

            '*** RECUPERO CHIAVE TESTATA

            Dim Chiave As Integer = 1
            ' The new row took the highest CHIAVE in the table, so within this transaction it is
            ' also the highest key among the rows carrying this session id.
            sSQL = "SELECT MAX(CHIAVE) FROM dt_allven_head WHERE USERINUSE = ?"
            DBCommand = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            DBCommand.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            Dim k As String = DBCommand.ExecuteScalar & ""
            ' An empty result leaves Chiave at 1. Otherwise the text is parsed as an Integer, so
            ' "10" becomes 10.
            If Not k = "" Then Chiave = Integer.Parse(k)

            Return Chiave

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' -1 lets the caller, which checks for a key of 0 or less, stop the creation.
            Return -1

        End Try

    End Function


    ''' <summary>
    ''' AGGIORNAMENTO TESTATA ALLESTIMENTO VENDITA 
    ''' </summary>
    ''' <returns></returns>
    Public Function AggiornaTestataAllestimentoVendita(ByVal ChiaveAllestimento As Integer _
                                                      , ByVal aggFlagStampato As Boolean _
                                                      , ByVal RicalcolaAutoPesiColli As Boolean _
                                                      , ByVal RicalcolaPalletTeorici As Boolean _
                                                      ) As Boolean

        ' Follows the same pattern as the creation wrapper: its own connection and transaction, a
        ' hand-off to the overload that takes them, a commit on True, and a rollback on False or
        ' on error.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' The three flags are passed through unchanged. A False from the inner update is
            ' turned into an exception so the catch rolls back its writes.
            If Not AggiornaTestataAllestimentoVendita(DBData, DBDataTran, ChiaveAllestimento, aggFlagStampato, RicalcolaAutoPesiColli, RicalcolaPalletTeorici) Then Throw New Exception("er_AggiornaTestataAllestimentoVendita")

            ' Commit must come before Close, since a pending transaction is rolled back when its
            ' connection closes.
            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is Nothing only if opening the connection or starting the transaction
            ' failed, in which case nothing needs undoing.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False

        Finally

            ' Closes the connection left open on the error path; after a successful Close the
            ' state check skips it.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()

        End Try

    End Function

#End Region

End Class
