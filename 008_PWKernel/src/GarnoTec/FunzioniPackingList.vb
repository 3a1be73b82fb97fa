' Splits a free packing-list row into two rows, manages the notes attached to packing-list rows,
' and reads single row-detail records. Most operations come as layered overloads. The outer one
' opens its own ODBC connection from Login.DBAziendaString and, for writes, a transaction that it
' commits or rolls back. The inner ones take the caller's connection and transaction, so several
' steps can share one unit of work. Errors are logged with Utility.LogRecord and returned as False
' or Nothing; inner steps throw marker exceptions that their own Catch turns into that result.
' Writes can optionally recalculate the packing-list header through AggiornaTestataPackingList
' inside the same transaction.
Imports PWKernel
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Web.HttpUtility



Imports Siberix_ReportWriter.Report
Imports Siberix_ReportWriter.Carattere
Imports Siberix_ReportWriter.Tabella
Imports Siberix_ReportWriter.Riga
Imports Siberix_ReportWriter.Output

Imports GarnoTec.FileManager
Imports GarnoTec.SQLManager
Imports PWKernel.FunzioniCommenti
Imports GarnoTec

Namespace Global.PWKernel
Partial Public Class FunzioniPackingList

#Region "Varie"


#End Region

#Region "DividiRiga"

    ''' <summary>
    ''' Entry point that owns the unit of work. It opens a connection and transaction, delegates to
    ''' the key-based overload, and commits only when that returns True. A False result is turned
    ''' into an exception so that control reaches the Catch and the rollback. The inner overloads
    ''' already log their own failures, so one failure can produce more than one log record.
    ''' </summary>
    Public Function DividiRigaLiberaPackingList(ByVal ChiaveRiga As Integer, _
                                                ByVal Quantita1 As Decimal, _
                                                ByVal Quantita2 As Decimal, _
                                                ByVal NumPalletDa1 As Integer, _
                                                ByVal NumPalletA1 As Integer, _
                                                ByVal NumImballi1 As Integer, _
                                                ByVal NumPalletDa2 As Integer, _
                                                ByVal NumPalletA2 As Integer, _
                                                ByVal NumImballi2 As Integer, _
                                                ByVal PesoLordo1 As Decimal, _
                                                ByVal PesoLordo2 As Decimal, _
                                                ByVal PesoNetto1 As Decimal, _
                                                ByVal PesoNetto2 As Decimal, _
                                                ByVal IFAggiornaTestataPackingList As Boolean) As Boolean

        'visto che la transazione viene chiusa, la utilizzo per inserire tutto e in caso di necessita' la mando a rollback.
        Dim MySUBQConnection As New OdbcConnection
        ' Starts as Nothing so the Catch can tell whether BeginTransaction was reached. If Open
        ' throws, no rollback is attempted on a transaction that does not exist.
        Dim MySUBQTransaction As OdbcTransaction = Nothing

        Try
            MySUBQConnection.ConnectionString = Login.DBAziendaString
            MySUBQConnection.Open()
            MySUBQTransaction = MySUBQConnection.BeginTransaction

            ' The delete and both inserts run inside MySUBQTransaction, so a failure at any step
            ' leaves the original row in place after the rollback.
            If Not DividiRigaLiberaPackingList(MySUBQConnection, MySUBQTransaction, ChiaveRiga, Quantita1, Quantita2, NumPalletDa1, NumPalletA1, NumImballi1, NumPalletDa2, NumPalletA2, NumImballi2, PesoLordo1, PesoLordo2, PesoNetto1, PesoNetto2, IFAggiornaTestataPackingList) Then
                Throw New Exception("er_DividiRigaLiberaPackingList")
            End If

            ' Commit happens before the explicit Close, so the Finally check sees a Closed state
            ' and does nothing on the success path.
            MySUBQTransaction.Commit()
            MySUBQConnection.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not (MySUBQTransaction Is Nothing) Then
                MySUBQTransaction.Rollback()
            End If

            Return False

        Finally
            ' Runs on every path, including after a rollback, so the connection is released even
            ' when Commit or Rollback itself throws.
            If Not MySUBQConnection.State = ConnectionState.Closed Then MySUBQConnection.Close()

        End Try

    End Function

    ''' <summary>
    ''' Loads the row by key inside the caller's transaction, then hands it to the row-based
    ''' overload. This overload neither commits nor rolls back; the caller owns DBdataTran and
    ''' decides the outcome from the Boolean result.
    ''' </summary>
    Public Function DividiRigaLiberaPackingList(ByRef DBdata As OdbcConnection, _
                                                ByRef DBdataTran As OdbcTransaction, _
                                                ByVal ChiaveRiga As Integer, _
                                                ByVal Quantita1 As Decimal, _
                                                ByVal Quantita2 As Decimal, _
                                                ByVal NumPalletDa1 As Integer, _
                                                ByVal NumPalletA1 As Integer, _
                                                ByVal NumImballi1 As Integer, _
                                                ByVal NumPalletDa2 As Integer, _
                                                ByVal NumPalletA2 As Integer, _
                                                ByVal NumImballi2 As Integer, _
                                                ByVal PesoLordo1 As Decimal, _
                                                ByVal PesoLordo2 As Decimal, _
                                                ByVal PesoNetto1 As Decimal, _
                                                ByVal PesoNetto2 As Decimal, _
                                                ByVal IFAggiornaTestataPackingList As Boolean) As Boolean

        Try
            Dim MyR As RigaPackingList = RecuperaRigaPackingList(DBdata, DBdataTran, ChiaveRiga)

            ' A row whose Chiave is not greater than zero is treated as not found, and the split
            ' is abandoned before anything is deleted.
            If Not MyR.Chiave > 0 Then
                Throw New Exception("er_RecuperaRigaPackingList")
            End If

            If Not DividiRigaLiberaPackingList(DBdata, DBdataTran, MyR, Quantita1, Quantita2, NumPalletDa1, NumPalletA1, NumImballi1, NumPalletDa2, NumPalletA2, NumImballi2, PesoLordo1, PesoLordo2, PesoNetto1, PesoNetto2, IFAggiornaTestataPackingList) Then
                Throw New Exception("er_DividiRigaLiberaPackingList_" & MyR.Chiave)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Does the actual split. Only rows of type RV_LIBERA are replaced: the original is deleted and
    ''' two new rows are inserted, copying every attribute of the original except the pallet ranges,
    ''' package ranges, quantities and weights, which come from the parameters. For any other row
    ''' type, no rows change, but the header is still refreshed when requested and the result is
    ''' True.
    ''' </summary>
    Public Function DividiRigaLiberaPackingList(ByRef DBdata As OdbcConnection, _
                                                ByRef DBdataTran As OdbcTransaction, _
                                                ByRef RigaOrigine As RigaPackingList, _
                                                ByVal Quantita1 As Decimal, _
                                                ByVal Quantita2 As Decimal, _
                                                ByVal NumPalletDa1 As Integer, _
                                                ByVal NumPalletA1 As Integer, _
                                                ByVal NumImballi1 As Integer, _
                                                ByVal NumPalletDa2 As Integer, _
                                                ByVal NumPalletA2 As Integer, _
                                                ByVal NumImballi2 As Integer, _
                                                ByVal PesoLordo1 As Decimal, _
                                                ByVal PesoLordo2 As Decimal, _
                                                ByVal PesoNetto1 As Decimal, _
                                                ByVal PesoNetto2 As Decimal, _
                                                ByVal IFAggiornaTestataPackingList As Boolean) As Boolean

        Try
            If RigaOrigine.TipoRiga = TipoRigaCicloAttivo.RV_LIBERA Then

                'cancello la riga originale
                Dim MyCS As New System.Collections.Specialized.StringCollection
                MyCS.Add("CHIAVE=" & RigaOrigine.Chiave)

                ' The where clause is built as "CHIAVE=<key>" in a StringCollection, which is the
                ' form Utility.DeleteRecord takes here. The returned count must be exactly 1: zero
                ' means the row no longer exists, and more than one means the key matched several
                ' rows. Either case aborts before any insert.
                Dim MyR As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "dt_pklist_rows", MyCS, True)

                If Not MyR = 1 Then Throw New Exception("er_DeleteRecord")

                'riga1
                Dim ImballiDa1 As Integer = 1
                ' Package numbers are renumbered from 1 across the two new rows rather than taken
                ' from the original row. Example: NumImballi1 = 3 and NumImballi2 = 2 give row 1
                ' packages 1..3 and row 2 packages 4..5. With NumImballi1 = 0, row 1 gets 1..0 and
                ' row 2 gets 1..NumImballi2.
                Dim ImballiA1 As Integer = NumImballi1

                'riga2
                Dim ImballiDa2 As Integer = NumImballi1 + 1
                ' The end of the range is the start plus the count minus one, so the range holds
                ' exactly NumImballi2 numbers. For example, 4 + 2 - 1 = 5.
                Dim ImballiA2 As Integer = ImballiDa2 + NumImballi2 - 1

                ' The first half keeps the original's packing list, allestimento, DDT links,
                ' product, row type and QuantitaOrigine, so both halves still point at the same
                ' source lines. The literal 0 values and False are passed as fixed arguments. The
                ' new key must be positive, or the split aborts.
                Dim MyRetId1 As Integer = InserisciRigaPackingList(DBdata, DBdataTran, _
                                                                    RigaOrigine.ChiavePackingList, _
                                                                    RigaOrigine.ChiaveAllestimento, _
                                                                    RigaOrigine.ChiaveRigaAllestimento, _
                                                                    RigaOrigine.TipoDDT, _
                                                                    RigaOrigine.ChiaveDDT, _
                                                                    RigaOrigine.ChiaveRigaDDT, _
                                                                    RigaOrigine.CodiceProdotto, _
                                                                    RigaOrigine.TipoRiga, _
                                                                    RigaOrigine.QuantitaOrigine, _
                                                                    NumPalletDa1, NumPalletA1, _
                                                                    RigaOrigine.TipoPallet, 0, _
                                                                    RigaOrigine.GruppoImballo, _
                                                                    RigaOrigine.ComponenteImballo, _
                                                                    0, _
                                                                    ImballiDa1, ImballiA1, _
                                                                    Quantita1, _
                                                                    RigaOrigine.UMPeso, PesoNetto1, PesoLordo1, _
                                                                    RigaOrigine.DimLunImballo, RigaOrigine.DimLarImballo, RigaOrigine.DimAltImballo, RigaOrigine.DimensioniImballo, RigaOrigine.VolumeImballo, _
                                                                    RigaOrigine.DimLunPallet, RigaOrigine.DimLarPallet, RigaOrigine.DimAltPallet, RigaOrigine.DimensioniPallet, RigaOrigine.VolumePallet, _
                                                                    False, _
                                                                    RigaOrigine.DescrizioneProdotto, RigaOrigine.PesoPallet, _
                                                                    RigaOrigine.CodIndiCons)

                If Not MyRetId1 > 0 Then Throw New Exception("er_InserisciRigaPackingList")

                ' The second half repeats the same copied fields with the second pallet range,
                ' package range, quantity and weights. Quantita2 and both weights are taken
                ' exactly as the caller supplies them; nothing here derives them from the original
                ' row.
                Dim MyRetId2 As Integer = InserisciRigaPackingList(DBdata, DBdataTran, _
                                                                    RigaOrigine.ChiavePackingList, _
                                                                    RigaOrigine.ChiaveAllestimento, _
                                                                    RigaOrigine.ChiaveRigaAllestimento, _
                                                                    RigaOrigine.TipoDDT, _
                                                                    RigaOrigine.ChiaveDDT, _
                                                                    RigaOrigine.ChiaveRigaDDT, _
                                                                    RigaOrigine.CodiceProdotto, _
                                                                    RigaOrigine.TipoRiga, _
                                                                    RigaOrigine.QuantitaOrigine, _
                                                                    NumPalletDa2, NumPalletA2, _
                                                                    RigaOrigine.TipoPallet, 0, _
                                                                    RigaOrigine.GruppoImballo, _
                                                                    RigaOrigine.ComponenteImballo, _
                                                                    0, _
                                                                    ImballiDa2, ImballiA2, _
                                                                    Quantita2, _
                                                                    RigaOrigine.UMPeso, PesoNetto2, PesoLordo2, _
                                                                    RigaOrigine.DimLunImballo, RigaOrigine.DimLarImballo, RigaOrigine.DimAltImballo, RigaOrigine.DimensioniImballo, RigaOrigine.VolumeImballo, _
                                                                    RigaOrigine.DimLunPallet, RigaOrigine.DimLarPallet, RigaOrigine.DimAltPallet, RigaOrigine.DimensioniPallet, RigaOrigine.VolumePallet, _
                                                                    False, _
                                                                    RigaOrigine.DescrizioneProdotto, RigaOrigine.PesoPallet, _
                                                                    RigaOrigine.CodIndiCons)

                If Not MyRetId2 > 0 Then Throw New Exception("er_InserisciRigaPackingList")

            End If

            'AGGIORNO TUTTO DOPO MODIFICHE PROPORZIONALI E VOLUMI E PESI
            If IFAggiornaTestataPackingList Then
                ' Refreshes the header after the row change so that header totals reflect the new
                ' rows. Because it runs in the same transaction, a failed refresh rolls back the
                ' whole split when the outer overload is in charge.
                If Not AggiornaTestataPackingList(DBdata, DBdataTran, RigaOrigine.ChiavePackingList) Then Throw New Exception("er_AggiornaTestataPackingList")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

#End Region

#Region "NoteLivelloPackingList"

    ''' <summary>
    ''' Read-only entry point. It opens a connection without starting a transaction and returns
    ''' Nothing if anything fails, including when the connection cannot be opened.
    ''' </summary>
    Public Function RecuperaNotaRigaPackingList(ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As ModalitaRestituzioneNota = ModalitaRestituzioneNota.Html) As Nota

        Dim MySQLNota_A As New OdbcConnection

        Try

            MySQLNota_A.ConnectionString = Login.DBAziendaString
            MySQLNota_A.Open()

            ' Left as Nothing on purpose: the inner overload passes it unchanged to PrelevaNota,
            ' so the read runs outside any transaction.
            Dim MySubNOTA_A As OdbcTransaction = Nothing

            Dim MyRet As Nota = RecuperaNotaRigaPackingList(MySQLNota_A, MySubNOTA_A, ChiaveNota, ModalitaRestituzione)

            MySQLNota_A.Close()

            Return MyRet

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            If Not MySQLNota_A.State = ConnectionState.Closed Then MySQLNota_A.Close()

        End Try

    End Function

    ''' <summary>
    ''' Convenience overload for a caller that has an open connection but no transaction. It
    ''' forwards Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaNotaRigaPackingList(ByRef DBdata As OdbcConnection, ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As ModalitaRestituzioneNota = ModalitaRestituzioneNota.Html) As Nota

        Try
            Return RecuperaNotaRigaPackingList(DBdata, Nothing, ChiaveNota, ModalitaRestituzione)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Reads one note by its own key from dt_pklist_rows_note. The code columns
    ''' CHIAVERIGAPACKINGLIST and CHIAVEPACKINGLIST are requested so the returned Nota carries them
    ''' in CampiCodice. The modify and delete paths rely on CampiCodice("CHIAVEPACKINGLIST") to find
    ''' the header to refresh, so that column must stay in MyCCS.
    ''' </summary>
    Public Function RecuperaNotaRigaPackingList(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As ModalitaRestituzioneNota = ModalitaRestituzioneNota.Html) As Nota

        Try
            Dim MyFC As New FunzioniCommenti(Login)

            Dim MyWCS As New System.Collections.Specialized.StringCollection
            MyWCS.Add("CHIAVE=" & ChiaveNota)

            Dim MyCCS As New System.Collections.Specialized.StringCollection
            MyCCS.Add("CHIAVERIGAPACKINGLIST")
            MyCCS.Add("CHIAVEPACKINGLIST")

            Dim MyRet As Nota = MyFC.PrelevaNota(DBdata, DBdataTran, "dt_pklist_rows_note", ModalitaRestituzione, MyWCS, MyCCS, True, Nothing)

            Return MyRet

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Outer read of all notes for one packing-list row. It uses its own connection with no
    ''' transaction and returns Nothing on failure.
    ''' </summary>
    Public Function RecuperaNoteRigaPackingList(ByVal ChiaveRigaPackingList As Integer, Optional ByVal ModalitaRestituzione As ModalitaRestituzioneNota = ModalitaRestituzioneNota.Html) As ArrayList

        Dim MySQLNota_A As New OdbcConnection

        Try

            MySQLNota_A.ConnectionString = Login.DBAziendaString
            MySQLNota_A.Open()

            Dim MySubNOTA_A As OdbcTransaction = Nothing

            Dim MyRet As ArrayList = RecuperaNoteRigaPackingList(MySQLNota_A, MySubNOTA_A, ChiaveRigaPackingList, ModalitaRestituzione)

            MySQLNota_A.Close()

            Return MyRet

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            If Not MySQLNota_A.State = ConnectionState.Closed Then MySQLNota_A.Close()

        End Try

    End Function

    ''' <summary>
    ''' Overload for a caller-supplied connection without a transaction.
    ''' </summary>
    Public Function RecuperaNoteRigaPackingList(ByRef DBdata As OdbcConnection, ByVal ChiaveRigaPackingList As Integer, Optional ByVal ModalitaRestituzione As ModalitaRestituzioneNota = ModalitaRestituzioneNota.Html) As ArrayList

        Try
            Return RecuperaNoteRigaPackingList(DBdata, Nothing, ChiaveRigaPackingList, ModalitaRestituzione)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Same pattern as the single-note read, but it filters on the owning row key instead of the
    ''' note key, so every note of that row is returned in one ArrayList. Each note carries the same
    ''' two code columns as the single-note read.
    ''' </summary>
    Public Function RecuperaNoteRigaPackingList(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaPackingList As Integer, Optional ByVal ModalitaRestituzione As ModalitaRestituzioneNota = ModalitaRestituzioneNota.Html) As ArrayList

        Try
            Dim MyFC As New FunzioniCommenti(Login)

            Dim MyWCS As New System.Collections.Specialized.StringCollection
            MyWCS.Add("CHIAVERIGAPACKINGLIST=" & ChiaveRigaPackingList)

            Dim MyCCS As New System.Collections.Specialized.StringCollection
            MyCCS.Add("CHIAVERIGAPACKINGLIST")
            MyCCS.Add("CHIAVEPACKINGLIST")

            Dim MyRet As ArrayList = MyFC.PrelevaNote(DBdata, DBdataTran, "dt_pklist_rows_note", ModalitaRestituzione, MyWCS, MyCCS, True, "", "")

            Return MyRet

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Wraps the insert and the optional header refresh in one transaction, so a new note is never
    ''' committed while the header refresh has failed.
    ''' </summary>
    Public Function InserisciNotaRigaPackingList(ByVal ChiaveRigaPackingList As Integer, ByVal ChiavePackingList As Integer, ByVal Nota As String, ByVal IfAggiornaTestataPackingList As Boolean) As Boolean

        'comprendo tutto in transaction cosi' si e' sicuri che tutto va a buon fine

        Dim MySQLNota_A As New OdbcConnection
        Dim MySubNOTA_A As OdbcTransaction = Nothing

        Try

            MySQLNota_A.ConnectionString = Login.DBAziendaString
            MySQLNota_A.Open()

            MySubNOTA_A = MySQLNota_A.BeginTransaction

            If Not InserisciNotaRigaPackingList(MySQLNota_A, MySubNOTA_A, ChiaveRigaPackingList, ChiavePackingList, Nota, IfAggiornaTestataPackingList) Then
                Throw New Exception("er_InserisciNotaRigaPackingList")
            End If

            MySubNOTA_A.Commit()
            MySQLNota_A.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not (MySubNOTA_A Is Nothing) Then
                MySubNOTA_A.Rollback()
            End If

            Return False

        Finally
            If Not MySQLNota_A.State = ConnectionState.Closed Then MySQLNota_A.Close()

        End Try

    End Function

    ''' <summary>
    ''' Inserts the note text with both keys as code fields, inside the caller's transaction. A
    ''' returned key that is not positive is treated as a failed insert.
    ''' </summary>
    Public Function InserisciNotaRigaPackingList(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaPackingList As Integer, ByVal ChiavePackingList As Integer, ByVal Nota As String, ByVal IfAggiornaTestataPackingList As Boolean) As Boolean

        Try
            Dim MyFC As New FunzioniCommenti(Login)

            'preparo gli hashtable con chiave valore dei campi
            Dim MyWHT As New Hashtable
            ' Storing the packing-list key on the note itself lets the modify and delete paths
            ' refresh the header from the note alone, without reading the packing-list row.
            MyWHT.Add("CHIAVERIGAPACKINGLIST", ChiaveRigaPackingList)
            MyWHT.Add("CHIAVEPACKINGLIST", ChiavePackingList)

            Dim MyRetId As Integer = MyFC.InserisciNuovoCommento(DBdata, DBdataTran, _
                                                                    "dt_pklist_rows_note", _
                                                                    MyWHT, Nota, _
                                                                    True, "", _
                                                                    False, "", False)

            If Not MyRetId > 0 Then
                Throw New Exception("er_InserisciNuovoCommento")
            End If

            If IfAggiornaTestataPackingList Then
                If Not AggiornaTestataPackingList(DBdata, DBdataTran, ChiavePackingList) Then Throw New Exception("er_AggiornaTestataPackingList")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Outer modify. It owns the connection and transaction and rolls back both the note change and
    ''' the header refresh together on any failure.
    ''' </summary>
    Public Function ModificaNotaRigaPackingList(ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal IfAggiornaTestataPackingList As Boolean) As Boolean

        Dim MySQLNota_A As New OdbcConnection
        Dim MySubNOTA_A As OdbcTransaction = Nothing

        Try

            MySQLNota_A.ConnectionString = Login.DBAziendaString
            MySQLNota_A.Open()

            MySubNOTA_A = MySQLNota_A.BeginTransaction

            If Not ModificaNotaRigaPackingList(MySQLNota_A, MySubNOTA_A, ChiaveNota, Nota, IfAggiornaTestataPackingList) Then
                Throw New Exception("er_ModificaNotaRigaPackingList")
            End If

            MySubNOTA_A.Commit()
            MySQLNota_A.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not (MySubNOTA_A Is Nothing) Then
                MySubNOTA_A.Rollback()
            End If

            Return False

        Finally
            If Not MySQLNota_A.State = ConnectionState.Closed Then MySQLNota_A.Close()

        End Try

    End Function

    ''' <summary>
    ''' Declared without an As clause, so under Visual Basic it returns an Object that holds the
    ''' Boolean; the caller's Not works on that value. It reads the note first, both to confirm it
    ''' exists and to learn its packing-list key, then rewrites the text.
    ''' </summary>
    Private Function ModificaNotaRigaPackingList(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal IfAggiornaTestataPackingList As Boolean)

        Try
            Dim MyFC As New FunzioniCommenti(Login)

            ' Read inside the same transaction, so it sees the state that this unit of work is
            ' about to change.
            Dim MyNota As FunzioniCommenti.Nota = RecuperaNotaRigaPackingList(DBdata, DBdataTran, ChiaveNota)

            If Not MyNota.Chiave > 0 Then
                Throw New Exception("er_RecuperaNotaRigaPackingList")
            End If

            Dim MyCC As New System.Collections.Specialized.StringCollection

            ' MyCC is an empty collection, so no code columns are passed along with the new text.
            If Not MyFC.ModificaCommento(DBdata, DBdataTran, "dt_pklist_rows_note", ChiaveNota, Nota, MyCC, False, True) Then
                Throw New Exception("er_ModificaCommento")
            End If

            If IfAggiornaTestataPackingList Then
                ' Uses the packing-list key read before the edit, taken from the note's code
                ' fields, to choose which header to refresh.
                If Not AggiornaTestataPackingList(DBdata, DBdataTran, MyNota.CampiCodice("CHIAVEPACKINGLIST")) Then Throw New Exception("er_AggiornaTestataPackingList")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Outer delete. The note removal and the optional header refresh commit or roll back together.
    ''' </summary>
    Public Function EliminaNotaRigaPackingList(ByVal ChiaveNota As Integer, ByVal IfAggiornaTestataPackingList As Boolean) As Boolean

        Dim MySQLNota_A As New OdbcConnection
        Dim MySubNOTA_A As OdbcTransaction = Nothing

        Try

            MySQLNota_A.ConnectionString = Login.DBAziendaString
            MySQLNota_A.Open()

            MySubNOTA_A = MySQLNota_A.BeginTransaction

            If Not EliminaNotaRigaPackingList(MySQLNota_A, MySubNOTA_A, ChiaveNota, IfAggiornaTestataPackingList) Then
                Throw New Exception("er_EliminaNotaRigaPackingList")
            End If

            MySubNOTA_A.Commit()
            MySQLNota_A.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not (MySubNOTA_A Is Nothing) Then
                MySubNOTA_A.Rollback()
            End If

            Return False

        Finally
            If Not MySQLNota_A.State = ConnectionState.Closed Then MySQLNota_A.Close()

        End Try

    End Function

    ''' <summary>
    ''' Looks the note up by key and passes the loaded Nota to the final overload. The lookup has to
    ''' happen first, because after deletion the packing-list key needed for the header refresh can
    ''' no longer be read.
    ''' </summary>
    Private Function EliminaNotaRigaPackingList(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal IfAggiornaTestataPackingList As Boolean)

        Try
            Dim MyFC As New FunzioniCommenti(Login)

            Dim MyNota As FunzioniCommenti.Nota = RecuperaNotaRigaPackingList(DBdata, DBdataTran, ChiaveNota)

            ' A missing note aborts before any delete is issued, so deleting an unknown key
            ' returns False rather than True.
            If Not MyNota.Chiave > 0 Then
                Throw New Exception("er_RecuperaNotaRigaPackingList")
            End If

            If Not EliminaNotaRigaPackingList(DBdata, DBdataTran, MyNota, IfAggiornaTestataPackingList) Then
                Throw New Exception("er_EliminaNotaRigaPackingList")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Deletes by the note's own key and then refreshes the header named in the note's code fields.
    ''' NotaOrigine must come from a read that included the CHIAVEPACKINGLIST code column.
    ''' </summary>
    Private Function EliminaNotaRigaPackingList(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NotaOrigine As Nota, ByVal IfAggiornaTestataPackingList As Boolean)

        Try
            Dim MyFC As New FunzioniCommenti(Login)

            Dim MyWCS As New System.Collections.Specialized.StringCollection
            MyWCS.Add("CHIAVE=" & NotaOrigine.Chiave)

            ' The where clause uses the same "CHIAVE=<key>" form as the row delete. Success
            ' depends only on EliminaCommento's Boolean result; no affected-row count is checked
            ' here.
            If Not MyFC.EliminaCommento(DBdata, DBdataTran, "dt_pklist_rows_note", MyWCS) Then
                Throw New Exception("er_eliminanota")
            End If

            If IfAggiornaTestataPackingList Then
                If Not AggiornaTestataPackingList(DBdata, DBdataTran, NotaOrigine.CampiCodice("CHIAVEPACKINGLIST")) Then Throw New Exception("er_AggiornaTestataPackingList")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

#End Region

#Region "DettagliRiga"

    ''' <summary>
    ''' Copies the DataRow under the enumerator's current position into a DettaglioRigaPackingList,
    ''' column by column through late-bound Current. The caller must already have called MoveNext.
    ''' Any conversion error is logged and gives Nothing.
    ''' </summary>
    Private Function RiempiStrutturaDettaglioRigaPackingList(ByVal RigheDati As IEnumerator) As DettaglioRigaPackingList

        'struttura di appoggio 
        Try
            Dim MyFR As New DettaglioRigaPackingList

            'struttura vera e propria
            With MyFR
                .Chiave = RigheDati.Current("CHIAVE")
                .ChiaveRigaPackingList = RigheDati.Current("CHIAVERIGAPACKINGLIST")
                .ChiavePackingList = RigheDati.Current("CHIAVEPACKINGLIST")

                .CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
                .ComponenteImballo = RigheDati.Current("COMPONENTEIMBALLO")
                .NumImballo = RigheDati.Current("NUMIMBALLO")
                .QuantitaAssociata = RigheDati.Current("QUANTITAASSOCIATA")
                .UMPeso = RigheDati.Current("UMPESO")

                .PesoNetto = RigheDati.Current("PESONETTO")
                .PesoLordo = RigheDati.Current("PESOLORDO")
            End With

            Return MyFR

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Outer detail read with its own connection and no transaction. It returns Nothing on failure.
    ''' </summary>
    Public Function RecuperaDettaglioRigaPackingList(ByVal ChiaveDettaglio As Integer) As DettaglioRigaPackingList

        Dim MyRigaSQL_R As New OdbcConnection

        Try

            'apro connessione e carico datatable
            MyRigaSQL_R.ConnectionString = Login.DBAziendaString
            MyRigaSQL_R.Open()

            Dim MySubRIGA_R As OdbcTransaction = Nothing
            Dim MyRetDett As DettaglioRigaPackingList = RecuperaDettaglioRigaPackingList(MyRigaSQL_R, MySubRIGA_R, ChiaveDettaglio)

            MyRigaSQL_R.Close()

            Return MyRetDett

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            If Not MyRigaSQL_R.State = ConnectionState.Closed Then MyRigaSQL_R.Close()

        End Try

    End Function

    ''' <summary>
    ''' Overload for a caller-supplied connection. It forwards Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaDettaglioRigaPackingList(ByRef DBdata As OdbcConnection, ByVal ChiaveDettaglio As Integer) As DettaglioRigaPackingList

        Try
            Dim MyRetDett As DettaglioRigaPackingList = RecuperaDettaglioRigaPackingList(DBdata, Nothing, ChiaveDettaglio)

            Return MyRetDett

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Loads one detail record by key into a DataTable and maps it. The result has three possible
    ''' forms: the mapped record, an empty instance when no row matches, or Nothing on error.
    ''' </summary>
    Public Function RecuperaDettaglioRigaPackingList(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDettaglio As Integer) As DettaglioRigaPackingList

        Try
            'classe risultato
            Dim MyDetTemp As New DettaglioRigaPackingList

            ' The key is an Integer, so the concatenated text can only hold a number.
            Dim MySQLQuery As String = "SELECT * FROM dt_pklist_rows_det WHERE CHIAVE=" & ChiaveDettaglio

            'eseguo la query e la metto in un data adapter
            Dim objCmd As OdbcCommand = Nothing
            ' The command is bound to the transaction only when one is given. ADO.NET requires a
            ' command on a connection with a pending transaction to be enlisted in that
            ' transaction, or execution fails.
            If DBdataTran Is Nothing Then
                objCmd = New OdbcCommand(MySQLQuery, DBdata)
            Else
                objCmd = New OdbcCommand(MySQLQuery, DBdata, DBdataTran)
            End If

            Dim daDati As New OdbcDataAdapter(objCmd)

            'lo metto in una datatable
            Dim dtDati As New DataTable
            daDati.Fill(dtDati)

            'ciclo tutte le righe
            Dim MyRigheDati As IEnumerator = dtDati.Rows.GetEnumerator

            ' Each row overwrites MyDetTemp, so if the key matched several rows the last one read
            ' wins.
            Do While MyRigheDati.MoveNext

                'trasferisco la riga in una struttura
                MyDetTemp = RiempiStrutturaDettaglioRigaPackingList(MyRigheDati)
            Loop

            Return MyDetTemp

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

#End Region

End Class
End Namespace
