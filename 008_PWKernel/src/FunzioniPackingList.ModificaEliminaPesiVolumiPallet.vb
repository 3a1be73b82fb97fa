' Maintains the pallet weight and volume rows attached to three kinds of document. Each kind has
' its own detail table and header table, chosen by a Select Case on the document enum. Changing or
' deleting a row first removes the warehouse movement linked to it. A change can then create a new
' movement, after which the row is written and the header totals are recomputed by summing every
' row of the document. Almost every method runs on the caller's ODBC connection and transaction;
' one delete overload opens its own connection and commits or rolls back. Errors are thrown
' internally, logged with the current user and returned as False, so callers chain on the Boolean
' result.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniPackingList

    ''' <summary>
    ''' Selects which table pair a method works on. Nessuno matches no Case, so the table names stay
    ''' empty strings.
    ''' </summary>
    Public Enum DocPesiVolumiPallet
        Nessuno = -1
        AllestimentoVendita = 0
        DDTVendita = 1
        DDTTrasporto = 2
    End Enum

    ''' <summary>
    ''' Mirrors one pallet row of a detail table. ChiaveMovimento above zero links a warehouse
    ''' movement, and zero means no movement is linked. ChiaveDoc is the key of the header row whose
    ''' totals include this row.
    ''' </summary>
    Public Structure PesiVolumiPallet
        Public Chiave As Integer
        Public ChiaveDoc As Integer
        Public ChiaveMovimento As Integer
        Public CodiceProdotto As String
        Public Quantita As Decimal
        Public DimLunPallet As Decimal
        Public DimLarPallet As Decimal
        Public DimAltPallet As Decimal
        Public DimensioniPallet As String
        Public VolumePallet As Decimal
        Public PesoPallet As Decimal
        Public Causale As String
    End Structure

    ''' <summary>
    ''' Rewrites an existing pallet row in a fixed order: load the stored row, drop its old
    ''' movement, create a new movement if a Causale is given, update the row, then refresh the
    ''' header totals. It returns True, or False after logging. dbDataRead is used only to create
    ''' the movement. Everything else runs in the caller's transaction, and rolling it back is left
    ''' to the caller.
    ''' </summary>
    Public Function ModificaPesiVolumiPallet(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal ChiaveDoc As Integer, ByVal Documento As DocPesiVolumiPallet, ByVal CodiceProdotto As String, ByVal Quantita As Decimal, ByVal DimLunPallet As Decimal, ByVal DimLarPallet As Decimal, ByVal DimAltPallet As Decimal, ByVal DimensioniPallet As String, ByVal VolumePallet As Decimal, ByVal PesoPallet As Decimal, ByVal Causale As String, Optional ByVal AggiornaTestataDocumento As Boolean = True)
        Try

            'Operazioni preliminari di settaggio delle variabili
            Dim TabellaPesiVolumiPallet As String = ""
            Select Case Documento
                Case DocPesiVolumiPallet.AllestimentoVendita
                    TabellaPesiVolumiPallet = "dt_allven_pevo"
                Case DocPesiVolumiPallet.DDTVendita
                    TabellaPesiVolumiPallet = "dt_ddtven_pevo"
                Case DocPesiVolumiPallet.DDTTrasporto
                    TabellaPesiVolumiPallet = "dt_ddttra_pevo"
            End Select


            'Recupero del record delle imputazioni
            Dim ObjPVPallet As PesiVolumiPallet
            ' The stored row is loaded first because the old movement key exists only in the
            ' database and not among the parameters. A returned Chiave of zero or less is treated
            ' as not found.
            ObjPVPallet = RecuperaPesiVolumiPallet(DBdata, DBdataTran, Chiave, Documento)
            If ObjPVPallet.Chiave <= 0 Then
                Throw New Exception("er_RecuperaPesiVolumiPallet_" & Chiave & "_" & Documento)
            End If

            'Eliminazione delle righe di Movimentazione Magazzino
            If ObjPVPallet.ChiaveMovimento > 0 Then
                If Not EliminaMovimentoMagazzinoPesiVolumiPallet(DBdata, DBdataTran, ObjPVPallet.ChiaveMovimento) Then
                    Throw New Exception("er_EliminaMovimentoMagazzinoPesiVolumiPallet_" & ObjPVPallet.ChiaveMovimento)
                End If
            End If

            'Eventuale Creazione del movimento di magazzino
            Dim ChiaveMovimento As Integer = 0
            ' An empty Causale means no movement. ChiaveMovimento then stays 0 and is written to
            ' the row, which unlinks the movement deleted above.
            If Causale <> "" Then
                ChiaveMovimento = InserisciMovimentoMagazzinoPesiVolumiPallet(dbDataRead, DBdata, DBdataTran, ChiaveDoc, Documento, CodiceProdotto, Quantita, Causale)
                ' Only a negative key counts as failure, so a returned 0 is accepted and stored.
                If ChiaveMovimento < 0 Then
                    Throw New Exception("er_InserisciMovimentoMagazzinoPesiVolumiPallet_" & Chiave & "_" & Documento)
                End If
            End If

            'Aggiornamento del record di dettaglio
            Dim SQLString As String = "UPDATE " & TabellaPesiVolumiPallet
            SQLString += " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLString += " PWUTENTE='" & Login.Utente & "',"
            SQLString += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"

            SQLString += " CHIAVEMOVIMENTO=" & ChiaveMovimento & ","

            SQLString += " CODICEPRODOTTO='" & Utility.ValidateString(CodiceProdotto, MatchType.Nessuno) & "',"

            ' Decimals are rounded to six places and any comma becomes a dot, so the SQL literal
            ' does not depend on the current culture. For example, 1.5 printed as "1,5" under an
            ' Italian culture is sent as 1.5.
            SQLString += " QUANTITA=" & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","

            SQLString += " DIMLUNPALLET=" & Math.Round(DimLunPallet, 6).ToString.Replace(",", ".") & ","
            SQLString += " DIMLARPALLET=" & Math.Round(DimLarPallet, 6).ToString.Replace(",", ".") & ","
            SQLString += " DIMALTPALLET=" & Math.Round(DimAltPallet, 6).ToString.Replace(",", ".") & ","
            SQLString += " DIMENSIONIPALLET='" & Utility.ValidateString(DimensioniPallet, MatchType.Nessuno) & "',"
            SQLString += " VOLUMEPALLET=" & Math.Round(VolumePallet, 6).ToString.Replace(",", ".") & ","
            SQLString += " PESOPALLET=" & Math.Round(PesoPallet, 6).ToString.Replace(",", ".") & ","

            SQLString += " CAUSALE='" & Utility.ValidateString(Causale, MatchType.Nessuno) & "'"

            SQLString += " WHERE CHIAVE=" & Chiave

            Dim DBCommand As New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' Exactly one row must change. A missing key (0 rows) or a duplicate key (2 or more
            ' rows) aborts before the totals are touched.
            If DBCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaPesiVolumiPallet_" & Chiave & "_" & Documento)
            End If

            'Aggiornamento della testata del documento
            If AggiornaTestataDocumento Then
                ' The totals are recomputed after the row update because they are summed from the
                ' stored rows, including the one just written.
                If Not AggiornaTotaliPesiVolumiDcoumento(DBdata, DBdataTran, ChiaveDoc, Documento) Then
                    Throw New Exception("er_AggiornaTotaleVolumeDcoumento_" & Documento & "_" & ChiaveDoc)
                End If
            End If

            'Tutto è andato bene
            Return True

        Catch ex As Exception
            ' Any exception, including those thrown above, ends here and becomes False. No
            ' rollback happens at this level.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Recomputes a document header from all its pallet rows. Volume and weight are each multiplied
    ''' by the row quantity, and the quantities are added up as the pallet count. For example, rows
    ''' (qty 2, vol 1.2, weight 25) and (qty 1, vol 0.8, weight 20) give TOTALEVOLUME 3.2,
    ''' PESOPALLET 70 and 3 pallets.
    ''' </summary>
    Public Function AggiornaTotaliPesiVolumiDcoumento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDoc As Integer, ByVal Documento As DocPesiVolumiPallet) As Boolean
        Try

            'Operazioni preliminari di settaggio delle variabili
            Dim TabellaPesiVolumiPallet As String = ""
            Dim TabellaTestata As String = ""
            Select Case Documento
                Case DocPesiVolumiPallet.AllestimentoVendita
                    TabellaPesiVolumiPallet = "dt_allven_pevo"
                    TabellaTestata = "dt_allven_head"
                Case DocPesiVolumiPallet.DDTVendita
                    TabellaPesiVolumiPallet = "dt_ddtven_pevo"
                    TabellaTestata = "dt_ddtven_head"
                Case DocPesiVolumiPallet.DDTTrasporto
                    TabellaPesiVolumiPallet = "dt_ddttra_pevo"
                    TabellaTestata = "dt_ddttra_head"
            End Select

            'Recupero della lista delle imputazioni correlate per calcolare il totale
            Dim Totale As Decimal = 0
            Dim TotPesNetto As Decimal = 0
            Dim TotNumeroPallet As Decimal = 0

            Dim ListaPesiVolumiPallet As ArrayList
            ' An empty list writes zeros to the header. If the list is Nothing, For Each raises an
            ' exception, which is caught and returns False.
            ListaPesiVolumiPallet = RecuperaListaPesiVolumiPallet(DBdata, DBdataTran, ChiaveDoc, Documento)
            For Each RigaDocumento As PesiVolumiPallet In ListaPesiVolumiPallet
                Totale += RigaDocumento.VolumePallet * RigaDocumento.Quantita
                TotPesNetto += RigaDocumento.PesoPallet * RigaDocumento.Quantita
                TotNumeroPallet += RigaDocumento.Quantita
            Next

            'Aggiornamento della testata del documento
            Dim SQLString As String = "UPDATE " & TabellaTestata
            SQLString += " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLString += " PWUTENTE='" & Login.Utente & "',"
            SQLString += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"

            ' The header is marked as not printed whenever its totals are rewritten.
            SQLString += " STAMPATO='false',"

            ' The transport DDT header keeps the pallet count in NUMEROPALLET, while the other two
            ' headers use PALLET.
            SQLString += " " & If(Documento = DocPesiVolumiPallet.DDTTrasporto, "NUMEROPALLET", "PALLET") & "=" & Math.Round(TotNumeroPallet, 6).ToString.Replace(",", ".") & ","

            SQLString += " PESOPALLET=" & Math.Round(TotPesNetto, 6).ToString.Replace(",", ".") & ","

            SQLString += " TOTALEVOLUME=" & Math.Round(Totale, 6).ToString.Replace(",", ".")

            SQLString += " WHERE CHIAVE=" & ChiaveDoc

            Dim DBCommand As New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' The header key must match exactly one row, otherwise the call fails.
            If DBCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_UpdateTestata_" & TabellaTestata & "_" & ChiaveDoc)
            End If

            'Tutto è andato bene
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes the shipping details typed for a document straight into its header. It then refreshes
    ''' the pallet totals unless told not to, using the same connection and transaction. Nothing
    ''' string arguments are sent as empty strings through If(x, "").
    ''' </summary>
    Public Function AggiornaDatiSpedizioneDocumento(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                                    ByVal ChiaveDoc As Integer, ByVal TipoDoc As DocPesiVolumiPallet, _
                                                    ByVal AspettoBeni1 As String, _
                                                    ByVal AspettoBeni2 As String, ByVal DettagliRitiro As String, _
                                                    ByVal NumColli As Integer, _
                                                    ByVal TotaleColli As Decimal, ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal, _
                                                    ByVal DataOraSpedizione As Date, ByVal DataOraConsReale As Date, _
                                                    Optional ByVal AggiornaTestataDocumento As Boolean = True) As Boolean

        Try

            'Operazion preliminari
            Dim TabellaTestata As String = ""
            Select Case TipoDoc
                Case DocPesiVolumiPallet.AllestimentoVendita
                    TabellaTestata = "dt_allven_head"
                Case DocPesiVolumiPallet.DDTVendita
                    TabellaTestata = "dt_ddtven_head"
                Case DocPesiVolumiPallet.DDTTrasporto
                    TabellaTestata = "dt_ddttra_head"
            End Select

            'Aggiornamento della testata del documento
            Dim SQLString As String = "UPDATE " & TabellaTestata
            SQLString += " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLString += " PWUTENTE='" & Login.Utente & "',"
            SQLString += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            SQLString += " STAMPATO='false',"

            SQLString += " ASPETTOESTERIOREDEIBENI1='" & Utility.ValidateString(If(AspettoBeni1, ""), MatchType.Nessuno) & "',"
            SQLString += " ASPETTOESTERIOREDEIBENI2='" & Utility.ValidateString(If(AspettoBeni2, ""), MatchType.Nessuno) & "',"

            SQLString += " DETTAGLIRITIRO='" & Utility.ValidateString(If(DettagliRitiro, ""), MatchType.Nessuno) & "',"

            ' The transport DDT has a single integer column for packages. The other two documents
            ' store NumColli as COLLISFUSI and the decimal TotaleColli as COLLI.
            If TipoDoc = DocPesiVolumiPallet.DDTTrasporto Then
                SQLString += " NUMEROCOLLI=" & NumColli & ","
            Else
                SQLString += " COLLISFUSI=" & NumColli & ","
                SQLString += " COLLI=" & Math.Round(TotaleColli, 6).ToString.Replace(",", ".") & ","
            End If

            ' Comparing a Date to Nothing tests for the default Date value, so an unset date is
            ' stored as SQL NULL. Any other date is written as an invariant-culture text such as
            ' '2000-01-31 14:05:00'.
            If DataOraSpedizione = Nothing Then
                SQLString += " DATAORASPEDIZIONE=" & "NULL" & ","
            Else
                SQLString += " DATAORASPEDIZIONE='" & DataOraSpedizione.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            End If

            SQLString += " PESONETTO=" & Math.Round(PesoNetto, 6).ToString.Replace(",", ".") & ","

            SQLString += " PESOLORDO=" & Math.Round(PesoLordo, 6).ToString.Replace(",", ".")

            ' Only the sales DDT has a real delivery date column. The clause starts with a comma
            ' because the PESOLORDO clause above ends without one.
            If TipoDoc = DocPesiVolumiPallet.DDTVendita Then
                SQLString += ", DATACONSEGNAREALE= " & If(DataOraConsReale = Nothing, "NULL", "'" & DataOraConsReale.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'")
            End If

            SQLString += " WHERE CHIAVE=" & ChiaveDoc

            Dim DBCommand As New OdbcCommand(SQLString, DBData, DBDataTran)
            If DBCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_UpdateTestata_" & TabellaTestata & "_" & ChiaveDoc)
            End If


            'Aggiornamento degli importi della testata del documento
            If AggiornaTestataDocumento Then
                ' This recalculation also overwrites PWDATA, PWUTENTE, PWPROGRAMMA and STAMPATO,
                ' which were just set above.
                If Not AggiornaTotaliPesiVolumiDcoumento(DBData, DBDataTran, ChiaveDoc, TipoDoc) Then
                    Throw New Exception("er_AggiornaTotaliPesiVolumiDcoumento " & TabellaTestata & " " & ChiaveDoc)
                End If
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Self-contained entry point. It opens a connection from Login.DBAziendaString, begins its own
    ''' transaction and runs the connection-based overload inside it. It commits only if that
    ''' overload reports success and rolls back on any failure.
    ''' </summary>
    Public Function EliminaPesiVolumiPallet(ByVal Chiave As Integer, ByVal Documento As DocPesiVolumiPallet, Optional ByVal AggiornaTestataDocumento As Boolean = True) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            ' The inner overload reports failure as False instead of throwing, so this check turns
            ' it into an exception to reach the rollback.
            If Not EliminaPesiVolumiPallet(DBdata, DBdataTran, Chiave, Documento, AggiornaTestataDocumento) Then
                Throw New Exception("er_EliminaPesiVolumiPallet_" & Chiave)
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, and in that case
            ' there is nothing to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            ' Runs on every path. The connection is closed only if the success path has not
            ' already closed it.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Resolves a row key into the full stored record, then delegates to the structure overload.
    ''' That overload needs the record's ChiaveMovimento and ChiaveDoc, which the key alone does not
    ''' supply.
    ''' </summary>
    Public Function EliminaPesiVolumiPallet(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Documento As DocPesiVolumiPallet, Optional ByVal AggiornaTestataDocumento As Boolean = True) As Boolean
        Try
            'Recupero del record 
            Dim ObjPVPallet As PesiVolumiPallet
            ObjPVPallet = RecuperaPesiVolumiPallet(DBdata, DBdataTran, Chiave, Documento)
            If ObjPVPallet.Chiave <= 0 Then
                Throw New Exception("er_RecuperaPEsiVolumiPallet_" & Chiave & "_" & Documento)
            End If

            'Eliminazione del record 
            If Not EliminaPesiVolumiPallet(DBdata, DBdataTran, ObjPVPallet, Documento, AggiornaTestataDocumento) Then
                Throw New Exception("er_EliminaPEsiVolumiPallet_" & ObjPVPallet.Chiave)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Deletes the given row and its linked movement, then optionally refreshes the header named by
    ''' ObjPVPallet.ChiaveDoc. The structure must hold the stored values, because its keys decide
    ''' what is deleted and which header is recalculated.
    ''' </summary>
    Public Function EliminaPesiVolumiPallet(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ObjPVPallet As PesiVolumiPallet, ByVal Documento As DocPesiVolumiPallet, Optional ByVal AggiornaTestataDocumento As Boolean = True) As Boolean
        Try

            Dim TabellaPesiVolumiPAllet As String = ""
            Select Case Documento
                Case DocPesiVolumiPallet.AllestimentoVendita
                    TabellaPesiVolumiPAllet = "dt_allven_pevo"
                Case DocPesiVolumiPallet.DDTVendita
                    TabellaPesiVolumiPAllet = "dt_ddtven_pevo"
                Case DocPesiVolumiPallet.DDTTrasporto
                    TabellaPesiVolumiPAllet = "dt_ddttra_pevo"
            End Select


            'Eliminazione degli imballi 
            If ObjPVPallet.ChiaveMovimento > 0 Then
                ' The movement is removed before the row, while its key is still known from the
                ' record. Both steps share the caller's transaction, so a failure in either one
                ' can be undone together.
                If Not EliminaMovimentoMagazzinoPesiVolumiPallet(DBdata, DBdataTran, ObjPVPallet.ChiaveMovimento) Then
                    Throw New Exception("er_EliminaMovimentoMagazzinoPesiVolumiPallet_" & ObjPVPallet.Chiave & "_" & Documento)
                End If
            End If


            'Eliminazione del record del dettaglio
            Dim DeleteCondition As New Specialized.StringCollection
            DeleteCondition.Add("CHIAVE=" & ObjPVPallet.Chiave)
            ' The delete must affect exactly one row. Zero or several rows make the whole delete
            ' fail.
            If Utility.DeleteRecord(DBdata, DBdataTran, TabellaPesiVolumiPAllet, DeleteCondition, True) <> 1 Then
                Throw New Exception("er_EliminaPesiVolumiPallet_" & ObjPVPallet.Chiave)
            End If

            'Aggiornamento della testata del documento
            If AggiornaTestataDocumento Then
                If Not AggiornaTotaliPesiVolumiDcoumento(DBdata, DBdataTran, ObjPVPallet.ChiaveDoc, Documento) Then
                    Throw New Exception("er_AggiornaTotaliPesiVolumiDcoumento " & ObjPVPallet.ChiaveDoc & "_" & Documento)
                End If
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every pallet row of a document. It passes False to each single delete so the header
    ''' is not recalculated once per row, and recalculates once at the end instead. With no rows
    ''' left, that final pass writes zero totals.
    ''' </summary>
    Public Function EliminaListaPesiVolumiPallet(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDoc As Integer, ByVal Documento As DocPesiVolumiPallet, Optional ByVal AggiornaTestataDocumento As Boolean = True) As Boolean
        Try

            'Recupero delle imputazoni
            Dim ListaPesiVolumiPallet As ArrayList
            ListaPesiVolumiPallet = RecuperaListaPesiVolumiPallet(DBdata, DBdataTran, ChiaveDoc, Documento)

            ' A Nothing list is an error, but an empty list passes through and only the header
            ' update runs.
            If ListaPesiVolumiPallet Is Nothing Then
                Throw New Exception("er_RecuperaListaPesiVolumiPallet_" & ChiaveDoc)
            End If

            'Per ogni lavorazione, eliminazione della imputazioni relative
            For Each ObjPVPallet As PesiVolumiPallet In ListaPesiVolumiPallet
                ' The first failing row stops the loop. Rows already deleted stay deleted only if
                ' the caller commits.
                If Not EliminaPesiVolumiPallet(DBdata, DBdataTran, ObjPVPallet, Documento, False) Then
                    Throw New Exception("er_EliminaPesiVolumiPallet_" & ObjPVPallet.Chiave)
                End If
            Next

            'Aggiornamento della testata del documento
            If AggiornaTestataDocumento Then
                If Not AggiornaTotaliPesiVolumiDcoumento(DBdata, DBdataTran, ChiaveDoc, Documento) Then
                    Throw New Exception("er_AggiornaTotaliPesiVolumiDcoumento " & ChiaveDoc & "_" & Documento)
                End If
            End If

            'Tutto Ok
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Removes one warehouse movement through FunzioniMagazzino, inside the caller's transaction.
    ''' The fixed False, True and "" arguments are passed through unchanged, and a False result
    ''' becomes this method's False.
    ''' </summary>
    Public Function EliminaMovimentoMagazzinoPesiVolumiPallet(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveMovimento As Integer) As Boolean
        Try
            Dim Magazzino As New FunzioniMagazzino(Login)
            If Not Magazzino.EliminaMovimentoMagazzino(DBdata, DBdataTran, ChiaveMovimento, False, True, "") Then
                Throw New Exception("er_EliminaMovimentoMagazzino_" & ChiaveMovimento)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Header data of a packing list. Its dates are held as Integer values, and it carries the
    ''' linked preparation and DDT keys alongside the totals.
    ''' </summary>
    Public Structure TestataPackingList
        Public Chiave As Integer
        Public Numero As String
        Public Data As Integer
        Public ChiaveAllestimento As Integer
        Public NumeroAllestimento As String
        Public DataAllestimento As Integer
        Public TipoDDT As TelnoVan.TelnoVan.TipoDDT
        Public ChiaveDDT As Integer
        Public NumeroDDT As String
        Public DataDDT As Integer
        Public Intestatario As String
        Public ClienteFatturazione As String
        Public IndirizzoAlternativo As String
        Public TotaleColli As Decimal
        Public TotalePesoNetto As Decimal
        Public TotalePesoLordo As Decimal
        Public TotalePallet As Decimal
        Public TotalePesoPallet As Decimal
        Public TotaleVolume As Decimal
        Public TotaleVolumeTeorico As Decimal
        Public Stampato As Boolean
        Public Confermato As Boolean
        Public Inviato As Boolean 'Indica se il DDT va rendicontato al commercialista
        Public AliasAS400 As String
    End Structure

    ''' <summary>
    ''' One packing list line. It ties a product quantity to a pallet number range (NumPalletDa to
    ''' NumPalletA) and a package number range (NumImballoDa to NumImballoA), with their own
    ''' dimensions, weights and volumes.
    ''' </summary>
    Public Structure RigaPackingList
        Public Chiave As Integer
        Public ChiavePackingList As Integer
        Public ChiaveAllestimento As Integer
        Public ChiaveRigaAllestimento As Integer
        Public TipoDDT As TelnoVan.TelnoVan.TipoDDT
        Public ChiaveDDT As Integer
        Public ChiaveRigaDDT As Integer
        Public CodiceProdotto As String
        Public DescrizioneProdotto As String
        Public TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo
        Public QuantitaOrigine As Decimal
        Public NumPalletDa As Integer
        Public NumPalletA As Integer
        Public TipoPallet As String
        Public ChiaveImballo As Integer
        Public GruppoImballo As String
        Public ComponenteImballo As String
        Public CapacitaImballo As Decimal
        Public NumImballoDa As Integer
        Public NumImballoA As Integer
        Public QuantitaAssociata As Decimal
        Public UMPeso As String
        Public PesoNetto As Decimal
        Public PesoLordo As Decimal
        Public DimLunImballo As Decimal
        Public DimLarImballo As Decimal
        Public DimAltImballo As Decimal
        Public DimensioniImballo As String
        Public VolumeImballo As Decimal
        Public DimLunPallet As Decimal
        Public DimLarPallet As Decimal
        Public DimAltPallet As Decimal
        Public DimensioniPallet As String
        Public VolumePallet As Decimal
        Public PesoPallet As Decimal
        Public CodIndiCons As Integer
    End Structure


    ''' <summary>
    ''' One package within a packing list line. It keeps the keys of both its line and its packing
    ''' list header, together with the package number and the weights assigned to it.
    ''' </summary>
    Public Structure DettaglioRigaPackingList
        Public Chiave As Integer
        Public ChiaveRigaPackingList As Integer
        Public ChiavePackingList As Integer
        Public CodiceProdotto As String
        Public ComponenteImballo As String
        Public NumImballo As Integer
        Public QuantitaAssociata As Decimal
        Public UMPeso As String
        Public PesoNetto As Decimal
        Public PesoLordo As Decimal
    End Structure
End Class
