' Edits, recalculates, deletes, archives as PDF and marks as printed the header of a packing list
' in dt_pklist_head. Each change is carried through to the archive table dt_arch, attached
' documents, notes, links and any linked sales delivery note. Most operations come in pairs. A
' public entry point opens its own ODBC connection from Login, starts a transaction, calls a
' worker overload and then commits or rolls back. The worker overload takes an open connection and
' transaction so it can join a larger unit of work, and it logs exceptions through
' Utility.LogRecord and returns False or 0, so callers must test the result and roll back
' themselves. Workers re-read the header with RecuperaPackingList before changing it, so the
' previous state can be compared with the new values.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.IO

Partial Public Class FunzioniPackingList


    ''' <summary>
    ''' Public entry point for editing a header. It owns the connection and transaction used by the
    ''' worker overload below, and returns True only after the commit succeeds. Any failure is
    ''' logged, rolled back and reported as False.
    ''' </summary>
    Public Function ModificaTestataPackingList(ByVal ChiaveTestata As Integer, ByVal NumeroPackingList As String, ByVal DataPackingList As Integer, _
                                               ByVal IndirizzoAlternativo As String, ByVal TotaleColli As Integer, ByVal TotalePesoNetto As Decimal, _
                                               ByVal TotalePesoLordo As Decimal, ByVal TotalePallet As Integer, ByVal TotalePesoPallet As Decimal, _
                                               ByVal TotaleVolume As Decimal, ByVal TotaleVolumeTeorico As Decimal) As Boolean

        ' Created before the Try so that Finally can test and close it even when Open throws.
        Dim DBdata As New OdbcConnection
        ' Stays Nothing until BeginTransaction succeeds, so the Catch never tries to roll back a
        ' transaction that was not started.
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            'azzero la mia connessione globale con il db
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            ' The worker reports failure as False rather than throwing, so its result is turned
            ' into an exception here to reach the rollback in the Catch.
            If Not ModificaTestataPackingList(DBdata, DBdataTran, ChiaveTestata, NumeroPackingList, DataPackingList, IndirizzoAlternativo, TotaleColli, _
                                              TotalePesoNetto, TotalePesoLordo, TotalePallet, TotalePesoPallet, TotaleVolume, TotaleVolumeTeorico) Then Throw New Exception("er_ModificaTestataPackingList")

            ' Commits only after the worker has updated the header, the archive record and the
            ' delivery note, so all of them are kept or discarded together.
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            ' Handles the paths that leave before the explicit Close, such as a failed Open,
            ' BeginTransaction, worker call or Commit.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function


    ''' <summary>
    ''' Worker overload that runs on the caller's connection and transaction and never commits or
    ''' rolls back. A False result can leave partial writes, which the caller must roll back.
    ''' </summary>
    Public Function ModificaTestataPackingList(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTestata As Integer, ByVal NumeroPackingList As String, ByVal DataPackingList As Integer, _
                                               ByVal IndirizzoAlternativo As String, ByVal TotaleColli As Integer, ByVal TotalePesoNetto As Decimal, _
                                               ByVal TotalePesoLordo As Decimal, ByVal TotalePallet As Integer, ByVal TotalePesoPallet As Decimal, _
                                               ByVal TotaleVolume As Decimal, ByVal TotaleVolumeTeorico As Decimal) As Boolean

        Try
            ' Read before the UPDATE so that PL keeps the old number and date for the comparison
            ' further down. A key that is not found gives Chiave <= 0 and stops the edit.
            Dim PL As FunzioniPackingList.TestataPackingList = RecuperaPackingList(DBdata, DBdataTran, ChiaveTestata)
            If PL.Chiave <= 0 Then Throw New Exception("er_RecuperaPackingList")

            ' Text values go through ODBC placeholders, while the integers, decimals and the
            ' yyyyMMdd date integer are concatenated into the SQL text.
            Dim SQLString As String = "UPDATE dt_pklist_head"

            SQLString &= " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLString &= " PWUTENTE=?,"
            SQLString &= " PWPROGRAMMA=?,"
            SQLString &= " NUMERO=?,"
            SQLString &= " DATA=" & DataPackingList & ","
            SQLString &= " INDIRIZZOALTERNATIVO=?,"
            SQLString &= " TOTALECOLLI=" & TotaleColli & ","
            ' Rounds to six decimals and swaps a comma separator for a dot, so the literal parses
            ' the same under any culture. For example, 12.3456789 prints as "12,345679" under an
            ' Italian culture and is written as 12.345679.
            SQLString &= " TOTALEPESONETTO=" & Math.Round(TotalePesoNetto, 6).ToString.Replace(",", ".") & ","
            SQLString &= " TOTALEPESOLORDO=" & Math.Round(TotalePesoLordo, 6).ToString.Replace(",", ".") & ","
            SQLString &= " TOTALEPALLET=" & TotalePallet & ","
            SQLString &= " TOTALEPESOPALLET=" & Math.Round(TotalePesoPallet, 6).ToString.Replace(",", ".") & ","
            SQLString &= " TOTALEVOLUME=" & Math.Round(TotaleVolume, 6).ToString.Replace(",", ".") & ","
            SQLString &= " TOTVOLTEORICO=" & Math.Round(TotaleVolumeTeorico, 6).ToString.Replace(",", ".") & ","
            ' Any edit resets STAMPATO to false. ArchiviaDocPackingList sets it back to true
            ' through SettaFlagStampatoTestataPackingList after saving a new PDF.
            SQLString &= " STAMPATO='false'"
            SQLString &= " WHERE CHIAVE=" & ChiaveTestata
            ' OdbcCommand binds parameters by position, not by name. The AddWithValue calls below
            ' must therefore follow the order of the ? marks: user, program, number, alternative
            ' address.
            Dim myCommand As New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' A Nothing value is sent as an empty string, so every placeholder always receives a
            ' string.
            myCommand.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            myCommand.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            myCommand.Parameters.AddWithValue("@NUMERO", If(NumeroPackingList, ""))
            myCommand.Parameters.AddWithValue("@INDIRIZZOALTERNATIVO", If(IndirizzoAlternativo, ""))
            ' Anything other than exactly one updated row aborts the edit.
            If myCommand.ExecuteNonQuery() <> 1 Then Throw New Exception("er_ModificaTestataPackingList")


            ' The archive record is touched only when the number or the date changed. PL still
            ' holds the values from before the header UPDATE.
            If PL.Numero <> NumeroPackingList OrElse PL.Data <> DataPackingList Then
                '---------------------------------------------------------------------------------------
                ' All'interno devo aggiornare il numero documento di dt_archivio.
                ' Lo cerco con i filtri sopra (Alias=PL.chiave E Tipo = "PACKINGLIST"), se lo trovo lo aggiorno con il nuovo numero,
                ' altrimenti do errore
                '---------------------------------------------------------------------------------------
                SQLString = "UPDATE dt_arch"

                SQLString &= " SET PWDATA=CURRENT_TIMESTAMP,"
                SQLString &= " PWUTENTE=?,"
                SQLString &= " PWPROGRAMMA=?,"
                SQLString &= " NUMERO=?,"
                ' DATA is included only when Utility.IsDate accepts the integer's text. Otherwise
                ' the archive keeps its previous date while the number is still updated.
                If Utility.IsDate(CStr(DataPackingList)) Then SQLString &= " DATA=" & DataPackingList & ","
                ' Both branches leave a trailing comma, either after "NUMERO=?," or after the DATA
                ' assignment, and it is removed here before WHERE is appended.
                If SQLString.EndsWith(",") Then SQLString = SQLString.Remove(SQLString.Length - 1, 1)
                ' The archive row is matched by ALIAS equal to the packing list key together with
                ' TIPO='PACKINGLIST'.
                SQLString &= " WHERE ALIAS=" & PL.Chiave
                SQLString &= " AND TIPO='PACKINGLIST'"
                myCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
                myCommand.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
                myCommand.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
                myCommand.Parameters.AddWithValue("@NUMERO", If(NumeroPackingList, ""))
                ' Only a negative count throws, so an update that matches zero archive rows is
                ' accepted.
                If myCommand.ExecuteNonQuery() < 0 Then Throw New Exception("er_dt_archiviodocumentale")
            End If

            ' Whenever the header is linked to a delivery note, that note's parcel, weight and
            ' pallet totals are overwritten with the values just entered, inside the same
            ' transaction. Unlike AggiornaTestataPackingList, this branch does not look at the
            ' delivery note type.
            If PL.ChiaveDDT > 0 Then
                '---------------------------------------------------------------------------------------
                ' All'interno devo richiamare la funzione ModificaPesiColliDDTVendita(ChiaveDDT, Peso, nPallet, PesoPallet)
                '---------------------------------------------------------------------------------------
                Dim FunzDDTVendita As New FunzioniDDTVendita(Login)
                If Not FunzDDTVendita.ModificaPesiColliDDTVendita(DBdata, DBdataTran, PL.ChiaveDDT, TotaleColli, TotalePesoNetto, TotalePesoLordo, TotalePallet, TotalePesoPallet) Then Throw New Exception("er_ModificaPesiColliDDTVendita")
            End If

            Return True
        Catch ex As Exception
            ' Only logs the error. The rollback belongs to whoever owns DBdataTran.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Public entry point for deleting a whole packing list. It uses the same open, begin,
    ''' delegate, then commit or rollback pattern, so the rows, notes, documents, header and links
    ''' are removed together or not at all.
    ''' </summary>
    Public Function EliminaTestataPackingList(ByVal ChiavePackingList As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            'azzero la mia connessione globale con il db
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            ' A False result from the worker becomes an exception so that the Catch rolls back any
            ' partial deletion.
            If Not EliminaTestataPackingList(DBdata, DBdataTran, ChiavePackingList) Then Throw New Exception("er_EliminaTestataPackingList")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function


    ''' <summary>
    ''' Worker overload that removes rows, header notes, attached documents, the header itself and
    ''' its links, in that order, inside the caller's transaction. The first step that fails throws,
    ''' and the method returns False.
    ''' </summary>
    Public Function EliminaTestataPackingList(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiavePackingList As Integer) As Boolean
        Try
            ' Each row is deleted one by one through EliminaRigaPackingList, so whatever that
            ' method does for a single row also runs here.
            Dim RighePL As ArrayList = RecuperaRighePackingList(DBdata, DBdataTran, ChiavePackingList, "")
            For Each PL As FunzioniPackingList.RigaPackingList In RighePL
                If Not EliminaRigaPackingList(DBdata, DBdataTran, PL.Chiave, False) Then Throw New Exception("er_EliminaRigaPackingList")
            Next

            '---------------------------------------------------------------------------------------
            '  Note registrate sulla testata della packing list.
            '---------------------------------------------------------------------------------------            
            Dim ArrayNote As ArrayList = RecuperaNoteTestataPackingList(DBdata, DBdataTran, ChiavePackingList, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A Nothing list is treated as having no notes to delete.
            If Not ArrayNote Is Nothing Then
                For Each objNota As FunzioniCommenti.Nota In ArrayNote
                    ' Note keys are converted with CInt, so each key must fit in an Integer or the
                    ' conversion throws and the deletion fails.
                    If Not EliminaNotaTestataPackingList(DBdata, DBdataTran, CInt(objNota.Chiave), False) Then Throw New Exception("er_EliminaNotaTestataPackingList")
                Next
            End If

            '-------------------------------------------------------------------------------------------------------------
            ' Elimino anche i file agganciati alla packing list
            '-------------------------------------------------------------------------------------------------------------            
            Dim FunzDoc As New FunzioniDocumentale(Login)
            ' The list can contain both main files and versions, and the test below tells them
            ' apart by Codice and Versione.
            Dim ArrayDoc As ArrayList = FunzDoc.RecuperaListaDocumentoDaChiaveDoc(DBdata, DBdataTran, ChiavePackingList, "PACKINGLIST")
            For Each objDoc As FunzioniDocumentale.DocumentProperty In ArrayDoc
                ' Main file-system files have their data deleted. Every other entry, including any
                ' with Codice <= 0, is only detached from this packing list through
                ' SlegaDocumentoDaChiaveDoc.
                If objDoc.Codice > 0 AndAlso objDoc.Versione = -1 Then   ' non è una versione, ma un file principale di tipo file system
                    If Not FunzDoc.EliminaFile_dati(DBdata, DBdataTran, objDoc.Codice) Then Throw New Exception("er_EliminaFile_dati_" & objDoc.Codice)
                Else
                    If Not FunzDoc.SlegaDocumentoDaChiaveDoc(DBdata, DBdataTran, objDoc.Codice) Then Throw New Exception("er_SlegaDocumentoDaChiaveDoc")
                End If
            Next
            '-------------------------------------------------------------------------------------------------------------

            Dim filtri As New Specialized.StringCollection
            ' The single condition CHIAVE=<key> is passed to Utility.DeleteRecord through this
            ' collection.
            filtri.Add("CHIAVE=" & ChiavePackingList)
            ' Exactly one header row must be deleted. If none or several are, the method returns
            ' False, and the caller's rollback also undoes the rows, notes and documents already
            ' removed.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_pklist_head", filtri, True) <> 1 Then Throw New Exception("er_EliminaTestataPackingList")

            '-------------------------------------------------------------------------------------------------------------
            ' Elimino anche le eventuali righe dalla "dt_legami" (il metodo math prende in considerazione sia la ricerca per
            ' Tabella_1 sia per Tabella_2)
            '-------------------------------------------------------------------------------------------------------------
            Dim FunzLegami As New FunzioniLegami(Login)
            ' Links are matched by equality on the key text on both sides (Entrambi). The return
            ' value is not tested, so this step makes the method fail only if it throws.
            FunzLegami.EliminaLegame(DBdata, DBdataTran, "dt_legami", CStr(ChiavePackingList), "PACKINGLIST", FunzioniLegami.TipiLegami.Entrambi, "", "", FunzioniLegami.FiltroLegame.Uguaglianza, False)
            '-------------------------------------------------------------------------------------------------------------

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Public entry point for recalculating the header totals from the rows, using the same open,
    ''' begin, delegate, then commit or rollback pattern.
    ''' </summary>
    Public Function AggiornaTestataPackingList(ByVal ChiaveTestata As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            'azzero la mia connessione globale con il db
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            ' The worker's False becomes an exception so that the Catch rolls back the partial
            ' recalculation.
            If Not AggiornaTestataPackingList(DBdata, DBdataTran, ChiaveTestata) Then Throw New Exception("er_AggiornaTestataPackingList")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function


    ''' <summary>
    ''' Worker overload that derives the header totals from the rows and writes them. It also clears
    ''' the confirmed and printed flags and obsoletes the archived versions of a list that was
    ''' printed. For a foreign sales delivery note, it copies the totals onto that note.
    ''' </summary>
    Public Function AggiornaTestataPackingList(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTestata As Integer) As Boolean
        Try
            ' Read before the UPDATE so that PL.Stampato still tells whether the list was printed
            ' before this recalculation.
            Dim PL As FunzioniPackingList.TestataPackingList = RecuperaPackingList(DBdata, DBdataTran, ChiaveTestata)
            If PL.Chiave <= 0 Then Throw New Exception("er_objPackingOri_" & ChiaveTestata)

            '------------------------------------------------------------------------------------------------
            ' Inizializzo le variabili usate per riaggiornare la testata
            '------------------------------------------------------------------------------------------------
            Dim Colli As Integer = 0
            Dim PesoNetto As Decimal = 0
            Dim PesoLordo As Decimal = 0
            ' Declared as Decimal although it only ever receives the integer NumPalletA values. It
            ' is converted with CInt when passed to the delivery note.
            Dim Pallet As Decimal = 0
            Dim Pesopallet As Decimal = 0
            Dim TipoPallet As String = ""
            Dim VolumeTotale As Decimal = 0

            'Inizializzo le variabili per il confronto con le righe precedenti
            Dim NumImballoDA As Integer = 0
            ' These hold the previous row's ranges. Because they start at zero, a first row whose
            ' range is 0 to 0 compares equal and its weights are not added.
            Dim NumImballoA As Integer = 0
            Dim NumPalletDA As Integer = 0
            Dim NumPalletA As Integer = 0
            '-----------------------------------------------------------------------------------------------

            Dim RighePL As ArrayList = RecuperaRighePackingList(DBdata, DBdataTran, ChiaveTestata, "")
            ' A weight is summed only when its pallet or parcel range differs from that of the
            ' immediately preceding row. The totals therefore depend on rows of one range
            ' following each other in the order RecuperaRighePackingList returns them.
            For Each objPackDett As FunzioniPackingList.RigaPackingList In RighePL

                'Ricerco i dati di testata relativi alle varie righe
                If objPackDett.NumImballoA > Colli Then Colli = objPackDett.NumImballoA
                ' Pallet likewise becomes the highest closing pallet number among the rows.
                If objPackDett.NumPalletA > Pallet Then Pallet = objPackDett.NumPalletA

                If If(objPackDett.TipoPallet, "").Trim <> "" Then TipoPallet = objPackDett.TipoPallet

                '-------------------------------------------------------------------------------------------------------------
                ' RECUPERO L'ULTIMO PESO PALLET SOLO SE HO CAMBIATO NUMERO RECORD
                ' PESO PALLET
                '-------------------------------------------------------------------------------------------------------------
                If NumPalletDA <> objPackDett.NumPalletDa OrElse NumPalletA <> objPackDett.NumPalletA Then
                    ' Example: rows with pallet ranges 1-1, 1-1 and 2-3 add the pallet volume and
                    ' weight of only the first and third rows, because the second repeats the
                    ' previous range.
                    VolumeTotale += objPackDett.VolumePallet
                    Pesopallet += objPackDett.PesoPallet
                End If


                '--------------------------------------------------------------------------------------------------------------
                ' PESI COLLI
                '---------------------------------------------------------------------------------------------------------------
                If NumImballoDA <> objPackDett.NumImballoDa OrElse NumImballoA <> objPackDett.NumImballoA Then
                    'Se sono passato al numero imballo succ Li sommo
                    PesoNetto += objPackDett.PesoNetto
                    ' Parcels follow the same rule. With parcel ranges 1-2 (net 10), 1-2 (net 10)
                    ' and 3-3 (net 4), PesoNetto ends at 14, not 24.
                    PesoLordo += objPackDett.PesoLordo
                End If


                'Tengo traccia della Riga di pallet e Colli precedenti  x effettuare i controlli al Bollettino precedente
                NumPalletDA = objPackDett.NumPalletDa
                NumPalletA = objPackDett.NumPalletA
                NumImballoDA = objPackDett.NumImballoDa
                NumImballoA = objPackDett.NumImballoA
            Next

            '------------------------------------------------------------------------------------------------------------
            ' Aggiorno i dati di testata della Packing List
            '------------------------------------------------------------------------------------------------------------
            Dim SQLString As String = "UPDATE dt_pklist_head"

            SQLString &= " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLString &= " PWUTENTE=?,"
            SQLString &= " PWPROGRAMMA=?,"
            ' Uses the same six-decimal rounding and comma-to-dot swap as
            ' ModificaTestataPackingList. TOTVOLTEORICO is not part of this recalculation and
            ' keeps its stored value.
            SQLString &= " TOTALEPALLET=" & Pallet & ","
            SQLString &= " TOTALEPESOPALLET=" & Math.Round(Pesopallet, 6).ToString.Replace(",", ".") & ","
            SQLString &= " TOTALECOLLI=" & Colli & ","
            SQLString &= " TOTALEPESONETTO=" & Math.Round(PesoNetto, 6).ToString.Replace(",", ".") & ","
            SQLString &= " TOTALEPESOLORDO=" & Math.Round(PesoLordo, 6).ToString.Replace(",", ".") & ","
            SQLString &= " TOTALEVOLUME=" & Math.Round(VolumeTotale, 6).ToString.Replace(",", ".") & ","
            ' A recalculation resets both the confirmed and the printed flags, whatever their
            ' previous values.
            SQLString &= " CONFERMATO='false',"
            SQLString &= " STAMPATO='false'"
            SQLString &= " WHERE CHIAVE=" & ChiaveTestata
            Dim myCommand As OdbcCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            myCommand.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            myCommand.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' Exactly one header row must be updated, or the recalculation fails.
            If myCommand.ExecuteNonQuery() <> 1 Then Throw New Exception("er_AggiornaTestataPackingList")
            '------------------------------------------------------------------------------------------------------------

            '------------------------------------------------------------------------------------------------------------
            ' Se la packing list è stampata la annullo
            '------------------------------------------------------------------------------------------------------------
            If PL.Stampato Then
                Dim FunzDoc As New FunzioniDocumentale(Login)
                If Not FunzDoc.SettaObsoletoTutteVersioni(DBdata, DBdataTran, "PACKINGLIST", ChiaveTestata) Then Throw New Exception("er_SettaObsoletoTutteVersioni_PKLIST_" & ChiaveTestata)

            End If
            '------------------------------------------------------------------------------------------------------------


            '-------------------------------------------------------------------------------------------------------------
            ' Se la packing list è dell'estero ricalcolo i pesi del DDT interno di vendita.
            '------------------------------------------------------------------------------------------------------------            
            If PL.ChiaveDDT > 0 AndAlso PL.TipoDDT = TelnoVan.TelnoVan.TipoDDT.DDT_estero_vendita Then
                Dim FunzDDT As New FunzioniDDTVendita(Login)
                If Not FunzDDT.ModificaPesiColliDDTVendita(DBdata, DBdataTran, PL.ChiaveDDT, Colli, PesoNetto, PesoLordo, CInt(Pallet), Pesopallet) Then Throw New Exception("er_ModificaPesiColliDDTVendita_" & PL.ChiaveDDT)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Public entry point that archives a generated PDF. It opens the company database and the
    ''' archive database, each with its own transaction, and returns the new document key, or 0 on
    ''' failure.
    ''' </summary>
    Public Function ArchiviaDocPackingList(ByVal ChiavePackingList As String, ByVal IndirizzoFileTemporaneo As String, ByVal InsInAreaTransitoInvioMail As Boolean) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            'azzero la mia connessione globale con il db
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            'apro la transazione
            DBdataTran = DBdata.BeginTransaction()

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            ' The archive transaction is independent of the company one. The worker writes through
            ' both, and they are committed one after the other below.
            DBArchivioTran = DBArchivio.BeginTransaction()

            '----------------------------------------------------------------------------------------------------------------------
            ' Salvo la packing list come file pdf nell'archivio unico
            '----------------------------------------------------------------------------------------------------------------------
            Dim Chiave As Integer = ArchiviaDocPackingList(DBdata, DBdataTran, DBArchivio, DBArchivioTran, ChiavePackingList, IndirizzoFileTemporaneo, InsInAreaTransitoInvioMail)
            ' The worker reports failure as a key of 0 or less, which is turned into an exception
            ' to reach both rollbacks.
            If Chiave <= 0 Then Throw New Exception("er_ArchiviaDocPackingList")
            '----------------------------------------------------------------------------------------------------------------------

            DBdataTran.Commit()
            ' Cleared once the company transaction has committed. If the archive commit below
            ' fails, the Catch then does not try to roll back a transaction that is already
            ' committed.
            DBdataTran = Nothing
            ' The two commits are separate operations. If this one throws, the company-side
            ' changes stay committed while the archive side is rolled back.
            DBArchivioTran.Commit()
            DBdata.Close()
            DBArchivio.Close()

            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            If Not DBArchivioTran Is Nothing Then DBArchivioTran.Rollback()
            Return 0
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function


    ''' <summary>
    ''' Worker overload that replaces any previously archived PDF of the packing list with a new
    ''' revision saved from IndirizzoFileTemporaneo. It then sets the search filters, obsoletes
    ''' older revisions, marks the header printed and, if asked, places the document in the transit
    ''' area. It returns the new document key, or 0.
    ''' </summary>
    Public Function ArchiviaDocPackingList(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                           ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, _
                                           ByVal ChiavePackingList As String, ByVal IndirizzoFileTemporaneo As String, ByVal InsInAreaTransitoInvioMail As Boolean) As Integer
        Try
            Dim myFunzDoc As New FunzioniDocumentale(Login)
            Dim myFunzInvioDoc As New FunzioniInvioDocumenti(Login)
            '-------------------------------------------------------------------------------------------------
            ' Recupero i dati documento della packing list
            '-------------------------------------------------------------------------------------------------
            Dim objPackingOri As TestataPackingList = RecuperaPackingList(DBdata, DBdataTran, CInt(ChiavePackingList))
            If objPackingOri.Chiave <= 0 Then Throw New Exception("er_RecuperaPackingList")

            '-------------------------------------------------------------------------------------------------
            ' Cerco eventuali record su dt_archivio che puntano a quella packing list
            ' se li trovo allora li elimino dal database logico facendo una proc che setta la versione a scrivi per la tabella corretta
            '-------------------------------------------------------------------------------------------------
            Dim objDoc As FunzioniDocumentale.DocumentProperty = myFunzDoc.PrelevaDocumentoDaChiaveDoc(DBdata, DBdataTran, objPackingOri.Chiave, "PACKINGLIST")
            ' Codice > 0 means a document already exists for this packing list. With Versione = -1
            ' that document is removed completely. Otherwise it stays and is only withdrawn from
            ' the outgoing mail area and the transit area.
            If objDoc.Codice > 0 Then
                If objDoc.Versione = -1 Then
                    If Not myFunzDoc.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, objDoc) Then Throw New Exception("er_EliminaFile_" & objDoc.Codice)
                Else
                    If Not myFunzInvioDoc.EliminaListaDocumentiDaAreaDiInvioMail(DBdata, DBdataTran, CStr(objDoc.Codice), False) Then Throw New Exception("er_EliminaListaDocumentiDaAreaDiInvioMail_" & objDoc.Codice)
                    If Not myFunzInvioDoc.EliminaListaDocumentiDaAreaDiTransito(DBdata, DBdataTran, CStr(objDoc.Codice), False) Then Throw New Exception("er_EliminaListaDocumentiDaAreaDiTransito_" & objDoc.Codice)

                End If
            End If
            '-------------------------------------------------------------------------------------------------

            '-------------------------------------------------------------------------------------------------
            ' Creo il nuovo file in base se ho o un'altra versione del documento oppure no
            ' Determino poi il numero revisione destinato ad essere il nuovo documento
            '-------------------------------------------------------------------------------------------------
            Dim PackingRevisione As Integer = 0
            ' The revision is 0 when there is no previous document, and otherwise the previous
            ' Versione + 1. For example, an existing version 2 gives revision 3, while an existing
            ' Versione of -1 gives 0 again.
            If objDoc.Codice > 0 Then PackingRevisione = objDoc.Versione + 1
            '-------------------------------------------------------------------------------------------------

            '-------------------------------------------------------------------------------------------------
            ' Assegno il nome file della top
            '-------------------------------------------------------------------------------------------------            
            Dim NomeFile As String = "PKL_" & objPackingOri.NumeroDDT
            ' The file name is built from the delivery note number, not the packing list number.
            ' Revision 3 gives "PKL_<NumeroDDT>_3.pdf", and revision 0 has no suffix. In the
            ' description below, Data is parsed as a yyyyMMdd integer and shown as dd/MM/yyyy, and
            ' a value that does not parse throws and yields 0.
            If PackingRevisione > 0 Then NomeFile &= "_" & PackingRevisione
            NomeFile &= ".pdf"
            '-------------------------------------------------------------------------------------------------

            '-------------------------------------------------------------------------------------------------
            ' Setto la descrizione del documento
            '-------------------------------------------------------------------------------------------------
            Dim Descrizione As String = "Packing List n. " & objPackingOri.Numero & " date " & DateTime.ParseExact(CStr(objPackingOri.Data), "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")

            '-------------------------------------------------------------------------------------------------
            ' Determino il tipo documento e il tipo percorso
            '-------------------------------------------------------------------------------------------------
            Dim TipoDoc As String = myFunzDoc.RecuperaTipoDoc_DaCausale(DBdata, DBdataTran, "PKLIST", FunzioniAnagrafiche.TipoCausale.Nessuno, "", "")
            ' The document type comes from RecuperaTipoDoc_DaCausale for PKLIST. If no type is
            ' found, nothing is saved.
            If TipoDoc Is Nothing OrElse TipoDoc = "" Then Throw New Exception("Er_RecuperaTipoDoc_DaCausale_PKLIST")

            Dim TipoPercorso As String = "PACKINGLIST"
            Dim NewChiave As Integer = myFunzDoc.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, _
                                                           NomeFile, IndirizzoFileTemporaneo, objPackingOri.Chiave, Descrizione, TipoDoc, _
                                                           objPackingOri.Numero, TipoPercorso, CStr(objPackingOri.Chiave), Login.Utente, PackingRevisione, "pdf", _
                                                           objPackingOri.Data, FunzioniDocumentale.TipoPercorso.Database, 0, objPackingOri.Intestatario, 0)
            ' A key of 0 or less from SalvaFile means the file was not stored, and the method
            ' returns 0.
            If NewChiave <= 0 Then Throw New Exception("er_SalvaFile")

            '-------------------------------------------------------------------------------------------------
            ' Recupero gli estremi del file salvato
            '-------------------------------------------------------------------------------------------------
            If Not myFunzDoc.SettaFiltriRicercaDocumento(DBdata, DBdataTran, NewChiave, objPackingOri.Intestatario, "", 0, "", objPackingOri.ClienteFatturazione, objPackingOri.Intestatario, _
                                                         "", "", "", "", "", "", "", 0, "", 0D, Nothing) Then Throw New Exception("er_SettaFiltriRicercaDocumento")

            '-------------------------------------------------------------------------------------------------
            ' Se ho una nuova revisione flaggo tutte le revisioni precedenti come obsolete
            '-------------------------------------------------------------------------------------------------            
            If PackingRevisione > 0 Then
                ' For a new revision, the earlier versions of this packing list's documents are
                ' marked obsolete with respect to NewChiave.
                If Not myFunzDoc.SettaObsoletoXNewVersione(DBdata, DBdataTran, "PACKINGLIST", objPackingOri.Chiave, NewChiave) Then Throw New Exception("er_SettaObsoletoXNewVersione_" & NewChiave)
            End If
            '-------------------------------------------------------------------------------------------------

            If PackingRevisione > -1 Then
                ' Marks the header printed. ModificaTestataPackingList and
                ' AggiornaTestataPackingList set this flag back to false.
                If Not SettaFlagStampatoTestataPackingList(DBdata, DBdataTran, CInt(ChiavePackingList)) Then Throw New Exception("er_SettaFlagStampatoTestataPackingList")
            End If

            If InsInAreaTransitoInvioMail Then
                ' Only when requested is the newly saved document also added to the transit area.
                If Not myFunzInvioDoc.InserisciInDocumentiInAreaDiTransito(DBdata, DBdataTran, NewChiave) Then Throw New Exception("er_InserisciInDocumentiInAreaDiTransito")
            End If

            ' Returns the key of the newly saved document, which the public overload passes back
            ' to its caller.
            Return NewChiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Public entry point that marks a header printed inside its own transaction.
    ''' </summary>
    Public Function SettaFlagStampatoTestataPackingList(ByVal ChiavePackingList As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            'azzero la mia connessione globale con il db
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            ' A False result from the worker becomes an exception so that the Catch rolls back.
            If Not SettaFlagStampatoTestataPackingList(DBdata, DBdataTran, ChiavePackingList) Then Throw New Exception("er_SettaFlagStampatoTestataPackingList")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function SettaFlagStampatoTestataPackingList(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiavePackingList As Integer) As Boolean
        Try
            Dim filtri As New Specialized.StringCollection
            filtri.Add("CHIAVE=" & ChiavePackingList)
            ' Utility.SetFlag receives the value 'true', the column STAMPATO and the CHIAVE
            ' filter. Any result other than exactly one affected row aborts.
            Dim result As Integer = Utility.SetFlag(DBdata, DBdataTran, "dt_pklist_head", "true", "STAMPATO", filtri)
            If result <> 1 Then Throw New Exception("er_SetFlag")


            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Public entry point for confirming a packing list. It opens a second connection without a
    ''' transaction and passes it to the worker overload ahead of the company connection and its
    ''' transaction.
    ''' </summary>
    Public Function ConfermaPackingList(ByVal ChiavePackingList As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        ' Only DBdataTran is committed or rolled back here, and this second connection never gets
        ' a transaction of its own.
        Dim DBdataArchivio As New OdbcConnection

        Try
            '----------------------------------------------------------------------------------------
            ' Azzero la mia connessione globale con il Database Aziendale
            '----------------------------------------------------------------------------------------
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            '----------------------------------------------------------------------------------------
            ' Azzero la mia connessione con il database dell'Archivio Unico
            '----------------------------------------------------------------------------------------
            DBdataArchivio.ConnectionString = Login.DBAziendaString
            DBdataArchivio.Open()

            ' The worker receives the second connection first and then the company connection and
            ' transaction, and its False result becomes an exception for the rollback.
            If Not ConfermaPackingList(DBdataArchivio, DBdata, DBdataTran, ChiavePackingList) Then Throw New Exception("er_ConfermaPackingList")

            DBdataTran.Commit()
            DBdata.Close()
            DBdataArchivio.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            ' Both connections are closed on every path, including when either Open fails.
            If DBdataArchivio.State <> ConnectionState.Closed Then DBdataArchivio.Close()
        End Try
    End Function
End Class
