' Maintains carrier tariff tier rows in dt_tarifvett_rows and computes the carrier tariff for a
' sales delivery note. Rows sharing tariff key, destination type and code, control type and
' validity interval form one group: editing a row rewrites those shared fields on the whole group,
' and deleting a row removes the whole group. The tier lookup returns, per destination type, the
' row with the highest starting quantity not above the requested quantity. The delivery-note
' calculation uses that tariff data through other helpers. Overloads that open their own
' connection delegate to ones that take a connection, and every method logs errors and reports
' them as False or Nothing.
Imports System.Data.Odbc
Imports System.Collections.Generic
Imports System.Collections.Specialized

Partial Public Class FunzioniTariffeVettori

#Region " Enumerazioni "

#End Region

#Region " Classi e Strutture "

#End Region

#Region " Funzioni e Subroutine "

#Region " Gestione Righe  "

    ''' <summary>
    ''' Runs two UPDATEs on the caller's connection and transaction and never commits or rolls back
    ''' itself, so on False the caller must roll back to undo a first update that already succeeded.
    ''' </summary>
    Public Function ModificaRigaTariffaVettore(ByRef DBData As OdbcConnection, ByRef DBDatatran As OdbcTransaction, ByVal Chiave As Integer, ByVal TipoDestinazione As TipoDestinazione, ByVal CodDestinazione As String, ByVal validitaDa As Integer, ByVal ValiditaA As Integer, ByVal TipoControllo As TipoControllo, ByVal Qtada As Decimal, ByVal Valore As Decimal, ByVal TipoVal As TipoValore, ByVal Preferenziale As Boolean) As Boolean
        Try
            ' Read before any UPDATE because the second statement must find the group by its old
            ' validity, destination and control values; only the first returned element is used.
            Dim ObjScaglioniAttuali As RigaTariffaVettore = RecuperaScaglioni(DBData, DBDatatran, Chiave)(0)
            Dim SQLString As String
            SQLString = "UPDATE dt_tarifvett_rows"
            SQLString += " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLString += " PWUTENTE='" & Login.Utente & "',"
            SQLString += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' Rounds to 6 decimals and swaps a comma separator for a dot so a culture-formatted
            ' decimal becomes a valid SQL literal, e.g. 12,5 becomes 12.5.
            SQLString += " QTADA=" & Math.Round(Qtada, 6).ToString.Replace(",", ".") & ","
            SQLString += " VALORE=" & Math.Round(Valore, 6).ToString.Replace(",", ".") & ","
            SQLString += " TIPOVALORE= " & CInt(TipoVal) & ","
            SQLString += " PREFERITO=" & Utility.Convert_BooleanToInt(Preferenziale)
            SQLString += " WHERE CHIAVE=" & Chiave
            Dim Command As OdbcCommand = New OdbcCommand(SQLString, DBData, DBDatatran)
            ' Exactly one row must carry this key; zero or several affected rows is treated as
            ' failure.
            If Command.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaRiga")
            'Eventually, we change intervals extremes
            SQLString = "UPDATE dt_tarifvett_rows"
            SQLString += " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLString += " PWUTENTE='" & Login.Utente & "',"
            SQLString += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' The first UPDATE left the group fields unchanged, so the edited row still matches
            ' the old-value WHERE below and at least one row is expected to be affected.
            SQLString += " VALIDITADA=" & validitaDa & ","
            SQLString += " VALIDITAA=" & ValiditaA & ","
            SQLString += " TIPODESTINAZIONE=" & CInt(TipoDestinazione) & ","
            SQLString += " CODDESTINAZIONE='" & Utility.ValidateString((CodDestinazione & "").Trim, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            SQLString += " TIPOCONTROLLO=" & CInt(TipoControllo)
            SQLString += " WHERE CHIAVETARIFFA=" & ObjScaglioniAttuali.ChiaveTariffa
            SQLString += " AND TIPODESTINAZIONE=" & CInt(ObjScaglioniAttuali.TipoDestinazione)
            SQLString += " AND CODDESTINAZIONE='" & Utility.ValidateString((ObjScaglioniAttuali.CodDestinazione & "").Trim, TelnoVan.TelnoVan.MatchType.Stringa) & "'"
            SQLString += " AND TIPOCONTROLLO = " & CInt(ObjScaglioniAttuali.TipoControllo)
            SQLString += " AND VALIDITADA=" & ObjScaglioniAttuali.validitaDa
            SQLString += " AND VALIDITAA=" & ObjScaglioniAttuali.ValiditaA
            Command = New OdbcCommand(SQLString, DBData, DBDatatran)
            ' No affected row means the group read earlier was not found under its old values.
            If Command.ExecuteNonQuery <= 0 Then Throw New Exception("er_ModificaTuttiScaglioni")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection and transaction, commits only when the group delete succeeds, and
    ''' rolls back otherwise.
    ''' </summary>
    Public Function EliminaRigaTariffaVettore(ByVal Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            ' The inner overload reports failure by returning False, so it is turned into an
            ' exception here to reach the Rollback in the Catch block.
            If EliminaRigaTariffaVettore(DBData, DBDataTran, Chiave) = False Then Throw New Exception("er_EliminaRigaTariffaVettore" & "_" & Chiave)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' The transaction is Nothing when opening the connection or starting the transaction
            ' failed, and then there is nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Removes every row of the group the keyed row belongs to, limited to the current company, not
    ''' only the row itself; it does not commit, so the caller's transaction decides the outcome.
    ''' </summary>
    Public Function EliminaRigaTariffaVettore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            ' The row is loaded first only to learn the group fields used in the WHERE list below.
            Dim ScaglioneDaEliminare As RigaTariffaVettore = RecuperaRigaTariffaVettore(DBdata, DBdataTran, Chiave)
            ' A key of zero or less in the returned structure means the row was not found.
            If ScaglioneDaEliminare.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaTariffaVettore" & "_" & Chiave)
            Dim Where As StringCollection = New StringCollection
            Where.Add("DITTA='" & Login.Azienda & "'")
            Where.Add("CHIAVETARIFFA=" & ScaglioneDaEliminare.ChiaveTariffa)
            Where.Add("VALIDITADA=" & ScaglioneDaEliminare.validitaDa)
            Where.Add("VALIDITAA=" & ScaglioneDaEliminare.ValiditaA)
            Where.Add("TIPODESTINAZIONE=" & CInt(ScaglioneDaEliminare.TipoDestinazione))
            Where.Add("CODDESTINAZIONE='" & Utility.ValidateString((ScaglioneDaEliminare.CodDestinazione & "").Trim, TelnoVan.TelnoVan.MatchType.Stringa) & "'")
            Where.Add("TIPOCONTROLLO=" & CInt(ScaglioneDaEliminare.TipoControllo))
            ' Deleting zero rows counts as failure; the exception text carries all the group
            ' fields to identify the group in the log.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_tarifvett_rows", Where, True) <= 0 Then Throw New Exception("er_DeleteRecord" & "_" & ScaglioneDaEliminare.ChiaveTariffa & "_" & ScaglioneDaEliminare.validitaDa & "_" & ScaglioneDaEliminare.ValiditaA & "_" & CInt(ScaglioneDaEliminare.TipoDestinazione) & "_" & ScaglioneDaEliminare.CodDestinazione & "_" & CInt(ScaglioneDaEliminare.TipoControllo))
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection without a transaction and delegates; a Nothing result from the inner call
    ''' is rethrown with the parameters so the log shows which lookup failed.
    ''' </summary>
    Public Function CalcolaScaglioniValiditiAl(ByVal ChiaveTariffa As Integer, ByVal Validita As Integer, ByVal Controllo As TipoControllo, ByVal Quantita As Decimal, ByVal DizFiltriDest As Dictionary(Of TipoDestinazione, String)) As Dictionary(Of TipoDestinazione, RigaTariffaVettore)
        Dim DbData As New OdbcConnection
        Try
            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()
            Dim ris As Dictionary(Of TipoDestinazione, RigaTariffaVettore)
            ris = CalcolaScaglioniValiditiAl(DbData, Nothing, ChiaveTariffa, Validita, Controllo, Quantita, DizFiltriDest)
            If ris Is Nothing Then Throw New Exception("er_CalcolaScaglioniValiditiAl" & "_" & ChiaveTariffa & "_" & Validita & "_" & CInt(Controllo) & "_" & Quantita)
            DbData.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DbData.State <> ConnectionState.Closed Then DbData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Convenience overload for callers that hold a connection but no transaction.
    ''' </summary>
    Public Function CalcolaScaglioniValiditiAl(ByRef DBData As OdbcConnection, ByVal ChiaveTariffa As Integer, ByVal Validita As Integer, ByVal Controllo As TipoControllo, ByVal Quantita As Decimal, ByVal DizFiltriDest As Dictionary(Of TipoDestinazione, String)) As Dictionary(Of TipoDestinazione, RigaTariffaVettore)
        Try
            Return CalcolaScaglioniValiditiAl(DBData, Nothing, ChiaveTariffa, Validita, Controllo, Quantita, DizFiltriDest)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns a dictionary keyed by destination type holding the applicable tier, or Nothing on
    ''' error; when no row qualifies the result is an empty dictionary, not Nothing.
    ''' </summary>
    Public Function CalcolaScaglioniValiditiAl(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveTariffa As Integer, ByVal Validita As Integer, ByVal Controllo As TipoControllo, ByVal Quantita As Decimal, ByVal DizFiltriDest As Dictionary(Of TipoDestinazione, String)) As Dictionary(Of TipoDestinazione, RigaTariffaVettore)
        Try
            'Predispongo la SQL di estrazione Righe
            Dim SQLString As String
            ' Rows with no company or the current company, and with an empty or null status, are
            ' eligible.
            SQLString = "SELECT * FROM dt_tarifvett_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') AND CHIAVETARIFFA = " & ChiaveTariffa
            ' BETWEEN is inclusive, so a Validita equal to either bound matches; only tiers whose
            ' starting quantity does not exceed Quantita survive.
            SQLString += " AND " & Validita & " BETWEEN VALIDITADA AND VALIDITAA" _
                      & " AND TIPOCONTROLLO = " & CInt(Controllo) _
                      & " AND QTADA <= " & Math.Round(Quantita, 6).ToString.Replace(",", ".")
            ' Without filters every destination type and code is eligible; each filter entry adds
            ' one type-and-code pair, combined with OR, e.g. " AND ( (TIPODESTINAZIONE=1 AND
            ' CODDESTINAZIONE='X') OR (...))".
            If DizFiltriDest IsNot Nothing AndAlso DizFiltriDest.Count > 0 Then
                SQLString += " AND ("
                Dim first As Boolean = True
                For Each item As KeyValuePair(Of TipoDestinazione, String) In DizFiltriDest
                    If Not first Then SQLString += " OR "
                    SQLString += " (TIPODESTINAZIONE=" & CInt(item.Key) _
                              & " AND CODDESTINAZIONE='" & Utility.ValidateString((item.Value & "").Trim, TelnoVan.TelnoVan.MatchType.Stringa) & "')"
                    first = False
                Next
                SQLString += ")"
            End If
            ' The descending order is what makes the first row seen for each destination type the
            ' highest qualifying tier.
            SQLString += " ORDER BY QTADA DESC"
            Dim Command As OdbcCommand = Nothing
            ' The transaction is attached to the command only when one was supplied.
            If DBDataTran Is Nothing Then
                Command = New OdbcCommand(SQLString, DBData)
            Else
                Command = New OdbcCommand(SQLString, DBData, DBDataTran)
            End If
            Dim DaIstruzioniSql As OdbcDataAdapter = New OdbcDataAdapter(Command)
            Dim TbIstruzioniSql As DataTable = New DataTable
            DaIstruzioniSql.Fill(TbIstruzioniSql)
            Dim EnIstruzioniSQL As IEnumerator(Of DataRow) = TbIstruzioniSql.Rows.GetEnumerator
            Dim ris As Dictionary(Of TipoDestinazione, RigaTariffaVettore) = New Dictionary(Of TipoDestinazione, RigaTariffaVettore)
            Dim ObjRigaTariffaVettore As RigaTariffaVettore = Nothing
            While EnIstruzioniSQL.MoveNext
                ObjRigaTariffaVettore = RiempiStrutturaRigaTariffaVettore(EnIstruzioniSQL)
                ' First row wins per destination type: with tiers starting at 0, 100 and 500 and
                ' Quantita 250, the query returns 100 then 0, so the 100 tier is kept; rows with
                ' equal QTADA have no defined order among themselves.
                If Not ris.ContainsKey(ObjRigaTariffaVettore.TipoDestinazione) Then ris.Add(ObjRigaTariffaVettore.TipoDestinazione, ObjRigaTariffaVettore)
            End While
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region " Spedizioni Doc di vendita  "

    ''' <summary>
    ''' Opens a read connection for the call, and returns False with a logged error if the
    ''' calculation fails.
    ''' </summary>
    Public Function CalcolaTariffaDDTVendita(ByVal ChiaveDDT As Integer, ByRef ValoreTariffa As Decimal, ByRef ValoreSpesaAccessoria As Decimal, Optional ByRef ObjTariffaUsata As TariffaVettore = Nothing) As Boolean
        Dim DBdataRead As New OdbcConnection
        Try
            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()
            If CalcolaTariffaDDTVendita(DBdataRead, ChiaveDDT, ValoreTariffa, ValoreSpesaAccessoria, ObjTariffaUsata) = False Then Throw New Exception("er_CalcolaTariffaDDTVendita" & "_" & ChiaveDDT)
            DBdataRead.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdataRead.State <> ConnectionState.Closed Then DBdataRead.Close()
        End Try
    End Function
    ''' <summary>
    ''' Loads the delivery-note header by key; a header key of zero or less means not found.
    ''' </summary>
    Public Function CalcolaTariffaDDTVendita(ByRef dbDataRead As OdbcConnection, ByVal ChiaveDDT As Integer, ByRef ValoreTariffa As Decimal, ByRef ValoreSpesaAccessoria As Decimal, Optional ByRef ObjTariffaUsata As TariffaVettore = Nothing) As Boolean
        Try
            Dim FunzDdtV As New FunzioniDDTVendita(Login)
            Dim TestataDDT As FunzioniDDTVendita.TestataDDTVendita = FunzDdtV.RecuperaTestataDDTVendita(dbDataRead, ChiaveDDT)
            If TestataDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita" & "_" & ChiaveDDT)
            ' A note without a carrier succeeds without touching ValoreTariffa or
            ' ValoreSpesaAccessoria.
            If (TestataDDT.Vettore & "").Trim = "" Then Return True
            If CalcolaTariffaDDTVendita(dbDataRead, TestataDDT, ValoreTariffa, ValoreSpesaAccessoria, ObjTariffaUsata) = False Then Throw New Exception("er_CalcolaTariffaDDTVendita" & "_" & TestataDDT.Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Computes ValoreTariffa and ValoreSpesaAccessoria through CalcolaTariffaSpedizione, and also
    ''' returns the tariff used through ObjTariffaUsata.
    ''' </summary>
    Public Function CalcolaTariffaDDTVendita(ByRef dbDataRead As OdbcConnection, ByVal ObjDDTVen As FunzioniDDTVendita.TestataDDTVendita, ByRef ValoreTariffa As Decimal, ByRef ValoreSpesaAccessoria As Decimal, Optional ByRef ObjTariffaUsata As TariffaVettore = Nothing) As Boolean
        Try
            'Provvisoriamente aggiunto che se non c'è il vettore il codice esce con TRUE, perchè essendo generica la funzione ha troppe eccezioni.
            'Questo però non va bene per l'inserimento documenti, quindi nella funzione che effettuerà l'inserimento si porrà l'accento su questo.
            If (ObjDDTVen.Vettore & "").Trim = "" Then Return True
            Dim FuncDdtVen As New FunzioniDDTVendita(Login)
            Dim FuncElep As New FunzioniElementi(Login)
            Dim FuncAnag As New FunzioniAnagrafiche(Login)
            Dim CodMag As String = ""
            Dim PesoLordoTot As Decimal = 0
            Dim SQlstring As String
            ' Sums the quantities of normal and externally inserted rows per warehouse, largest
            ' total first.
            SQlstring = "SELECT MAGAZZINO,COALESCE(SUM(QUANTITA), 0) AS QTATOT FROM dt_ddtven_rows "
            SQlstring += " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            SQlstring += " AND CHIAVEDDT = " & ObjDDTVen.Chiave
            SQlstring += " AND TIPORIGA IN(" & TelnoVan.TelnoVan.TipoRiga.Normale & ", " & TelnoVan.TelnoVan.TipoRiga.Inserito_da_altra_gestione & ")"
            SQlstring += " GROUP BY MAGAZZINO ORDER BY QTATOT DESC"
            Dim RigheMag As IEnumerator(Of DataRow) = Utility.GetIEnumerator(dbDataRead, SQlstring, Nothing)
            While RigheMag.MoveNext
                ' The first row belongs to the warehouse with the largest quantity, which selects
                ' the tariff; the total adds every warehouse, e.g. A=30 and B=50 gives CodMag B
                ' and PesoLordoTot 80.
                If CodMag = "" Then CodMag = CStr(RigheMag.Current("MAGAZZINO"))
                PesoLordoTot += RigheMag.Current("QTATOT")
            End While
            ' A blank returned code means the carrier record does not exist, which is an error,
            ' unlike a blank carrier on the note.
            Dim Vettore As FunzioniElementi.AnagraficaElementi = FuncElep.PrelevaAnagraficaElementi(dbDataRead, (ObjDDTVen.Vettore & "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
            If (Vettore.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_VETTORE" & "_" & (ObjDDTVen.Vettore & "").Trim)
            ' The tariff is only computed when the carrier has a linked supplier code; otherwise
            ' the method returns True with the output values untouched.
            If (Vettore.AttributiFinanziari.CodFornCorr & "").Trim <> "" Then
                Dim Fornitore As FunzioniElementi.AnagraficaElementi = FuncElep.PrelevaAnagraficaElementi(dbDataRead, (Vettore.AttributiFinanziari.CodFornCorr & "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                If (Fornitore.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi" & "_FORNCOLL" & "_" & (Vettore.AttributiFinanziari.CodFornCorr & "").Trim & "_VETTORE" & "_" & Vettore.Codice)
                ' The tariff is chosen by carrier, main warehouse, the linked supplier's currency
                ' and the note's date.
                ObjTariffaUsata = RecuperaTariffaDaVettoreMagazzinoValuta(dbDataRead, Vettore.Codice, CodMag, Fornitore.Valuta, ObjDDTVen.DataDDT)
                If ObjTariffaUsata.Chiave <= 0 Then Return True 'Esco senza aver trovato la tariffa interessata
                'La tariffa trovata la utilizziamo per calcolare la tariffa del DDT
                Dim StrutturaProvince As Dictionary(Of String, FunzioniAnagrafiche.Provincia) = FuncAnag.RecuperaHashProvince(dbDataRead)
                If StrutturaProvince Is Nothing Then Throw New Exception("er_RecuperaHashProvince")
                Dim CodNazSped As Integer = 0
                Dim CodProvSped As String = ""
                ' The province table loaded above is passed on to CalcolaTariffaSpedizione; here
                ' the shipping nation and province are resolved.
                Dim IndizzoDDTVen As FunzioniDDTVendita.IndizzoDDTVendita = FuncDdtVen.RecuperaUltimoIndizzoDDT(dbDataRead, ObjDDTVen.Chiave)
                ' A ChiaveDDT of 0 means the note has no saved address of its own, so the
                ' destination comes from the original account holder's data.
                If IndizzoDDTVen.ChiaveDDT = 0 Then
                    'Errore non c'è un indirizzo proprio sul DDT salvato recupero quindi dall'anagrafica intestatario originale
                    Dim Intestatario As FunzioniElementi.AnagraficaElementi = FuncElep.PrelevaAnagraficaElementi(dbDataRead, ObjDDTVen.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, False, False, False, False)
                    If (Intestatario.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi" & "_" & ObjDDTVen.IntestatarioOriginale)
                    Dim IndirizzoDest As FunzioniElementi.AnagraficaIndirizzo = Nothing
                    ' A non-empty, positive alternative address takes precedence; Integer.Parse
                    ' throws on non-numeric text, which ends in the Catch and returns False.
                    If (ObjDDTVen.IndirizzoAlternativo & "").Trim <> "" AndAlso Integer.Parse(ObjDDTVen.IndirizzoAlternativo) > 0 Then
                        'Verifico se c'è indirizzo altenativo in quanto è possibile in inserimento caricare l'ind legato al fornitore intestatario
                        IndirizzoDest = FuncElep.PrelevaAnagraficaIndirizzo(dbDataRead, CInt(ObjDDTVen.IndirizzoAlternativo))
                        If IndirizzoDest.Codice = 0 Then Throw New Exception("er_PrelevaAnagraficaIndirizzo" & "_" & ObjDDTVen.IndirizzoAlternativo)
                    ElseIf Intestatario.Indirizzi IsNot Nothing AndAlso Intestatario.Indirizzi.Count > 0 Then
                        'Verifica l'indirizzo del fornitore intestatario 1° dell'elenco
                        IndirizzoDest = CType(Intestatario.Indirizzi(0), FunzioniElementi.AnagraficaIndirizzo)
                    Else
                        ' Without any address the destination cannot be determined, so the
                        ' calculation fails.
                        Throw New Exception("er_NoIndirizzo" & "_" & ObjDDTVen.Chiave)
                    End If
                    CodNazSped = IndirizzoDest.Nazione
                    CodProvSped = (IndirizzoDest.Provincia & "").Trim
                Else
                    'Se c'è indirizzo proprio sul DDT salvato, lo recupero
                    CodNazSped = IndizzoDDTVen.Naz_Sped
                    CodProvSped = (IndizzoDDTVen.Prov_Sped & "").Trim
                End If
                ' Receives both the header gross weight and the summed row quantity, plus pallets,
                ' packages and volume; its results land in the ByRef output values.
                If Not CalcolaTariffaSpedizione(dbDataRead, ObjDDTVen.Vettore, ObjDDTVen.IntestatarioOriginale, ObjDDTVen.ClienteFatturazione, CodProvSped, CodNazSped, ObjDDTVen.DataDDT, ObjDDTVen.PesoLordo, ObjDDTVen.Pallet, ObjDDTVen.PesoPallet, CInt(ObjDDTVen.TotaleColli), ObjDDTVen.TotaleVolume, PesoLordoTot, ObjTariffaUsata, StrutturaProvince, ValoreTariffa, ValoreSpesaAccessoria) Then Throw New Exception("er_CalcolaTariffaSped_DDT" & "_" & ObjDDTVen.Chiave)
            End If
            ' Also reached when no supplier is linked or no tariff was found, so True alone does
            ' not mean a value was computed.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#End Region

End Class
