' Reads, inserts, edits and deletes the notes attached to a packing list header, sets the sent
' flag on a header, and loads packing list rows into RigaPackingList structures. Each public
' overload without a connection opens its own ODBC connection from Login.DBAziendaString, starts a
' transaction, calls the overload that takes connection and transaction, and commits or rolls
' back. The inner overloads catch their own errors, log them and return False or Nothing, so the
' wrappers only see a result flag. Note storage goes through FunzioniCommenti on
' dt_pklist_head_note. Row lookups query dt_pklist_rows and map each row with
' RiempiStrutturaRigaPackingList.
Imports System.Web
Imports System.Data.Odbc
Imports System.Math
Imports PWDataDefinition.DO_PackingList
Imports PWDataDefinition.DC_Imballo
Partial Public Class FunzioniPackingList
    
 ''' <summary>
 ''' Returns the notes of one packing list header as the ArrayList built by PrelevaNote, in HTML
 ''' unless another mode is given. The caller owns the connection, and the transaction may be
 ''' Nothing. For key 42 the filter passed is "CHIAVEPACKINGLIST=42", and only CHIAVEPACKINGLIST and
 ''' KNOTAORIGINE are requested as extra fields. Any exception is logged and gives Nothing, so
 ''' callers must check for Nothing before iterating.
 ''' </summary>
 Public Function RecuperaNoteTestataPackingList(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiavePackingList As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As ArrayList
        Try
            Dim FunCommenti As New FunzioniCommenti(Login)
            Dim DescrizioniCampiObbligatorio As New System.Collections.Specialized.StringCollection
            DescrizioniCampiObbligatorio.Add("CHIAVEPACKINGLIST=" & ChiavePackingList)
            Dim DescrizioniCamposLeggere As New System.Collections.Specialized.StringCollection
            DescrizioniCamposLeggere.Add("CHIAVEPACKINGLIST")
            DescrizioniCamposLeggere.Add("KNOTAORIGINE")
            Return FunCommenti.PrelevaNote(DBdata, DBdataTran, "dt_pklist_head_note", ModalitaRestituzione, DescrizioniCampiObbligatorio, DescrizioniCamposLeggere, True, "", "")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    
 ''' <summary>
 ''' Runs the note insert, and the optional header update, in a single transaction on a connection
 ''' it opens and closes itself.
 ''' </summary>
 Public Function InserisciNotaTestataPackingList(ByVal ChiavePackingList As Integer, ByVal Nota As String, ByVal kNotaOrigine As Integer, ByVal IfAggiornaTestataPackingList As Boolean) As Boolean
        Dim DbDataR As New OdbcConnection
        Dim DbTran As OdbcTransaction = Nothing
        Try
        DbDataR.ConnectionString = Login.DBAziendaString
            DbDataR.Open()
            DbTran = DbDataR.BeginTransaction
            ' The inner overload reports failure by returning False, so throwing here is what
            ' routes control to the rollback in the Catch.
            If Not InserisciNotaTestataPackingList(DbDataR, DbTran, ChiavePackingList, Nota, kNotaOrigine, IfAggiornaTestataPackingList) Then Throw New Exception("er_InserisciNotaTestataPackingList")
            DbTran.Commit()
            DbDataR.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DbTran is still Nothing when Open or BeginTransaction failed, so there is nothing to
            ' roll back in that case.
            If DbTran IsNot Nothing Then DbTran.Rollback()
            Return False
        Finally
            ' Closes the connection on every exit path that did not reach the explicit Close, such
            ' as a failed commit.
            If Not DbDataR.State = ConnectionState.Closed Then DbDataR.Close()
        End Try
    End Function
    
 ''' <summary>
 ''' Inserts the note text with its packing list key and origine key inside the caller's
 ''' transaction. Here the header update is opt-in and defaults to False. This overload never
 ''' commits or rolls back; the caller decides that from the returned Boolean.
 ''' </summary>
 Public Function InserisciNotaTestataPackingList(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiavePackingList As Integer, ByVal Nota As String, ByVal kNotaOrigine As Integer, Optional ByVal IfAggiornaTestataPackingList As Boolean = False) As Boolean
        Try
            Dim FunCommenti As New FunzioniCommenti(Login)
            Dim HashCampi As New Hashtable
            HashCampi.Add("CHIAVEPACKINGLIST", ChiavePackingList)
            HashCampi.Add("KNOTAORIGINE", kNotaOrigine)
            ' A result of zero or less from InserisciNuovoCommento is treated as a failed insert.
            If FunCommenti.InserisciNuovoCommento(DBdata, DBdataTran, "dt_pklist_head_note", HashCampi, Nota, True, "", False, "", False) <= 0 Then Throw New Exception("er_InserisciNuovoCommento")
            ' The header update shares the transaction, so when called through the wrapper a
            ' failure here also discards the note just inserted.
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
 ''' Same open, transaction, commit or rollback pattern as the insert wrapper, applied to an edit of
 ''' the note identified by ChiaveNota.
 ''' </summary>
 Public Function ModificaNotaTestataPackingList(ByVal ChiaveNota As Integer,  ByVal Nota As String, ByVal kNotaOrigine As Integer, ByVal IfAggiornaTestataPackingList As Boolean) As Boolean
        Dim DbDataR As New OdbcConnection
        Dim DbTran As OdbcTransaction = Nothing
        Try
        DbDataR.ConnectionString = Login.DBAziendaString
            DbDataR.Open()
            DbTran = DbDataR.BeginTransaction
            If Not ModificaNotaTestataPackingList(DbDataR, DbTran, ChiaveNota, Nota, kNotaOrigine, IfAggiornaTestataPackingList) Then Throw New Exception("er_ModificaNotaTestataPackingList")
            DbTran.Commit()
            DbDataR.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DbTran Is Nothing Then DbTran.Rollback()
            Return False
        Finally
            If Not DbDataR.State = ConnectionState.Closed Then DbDataR.Close()
        End Try
    End Function
    
    ''' <summary>
    ''' Declared without a return type, so it returns an Object holding a Boolean. The wrapper's Not
    ''' test converts it back.
    ''' </summary>
    Private Function ModificaNotaTestataPackingList(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal kNotaOrigine As Integer, ByVal IfAggiornaTestataPackingList As Boolean)
        Try
            Dim FunCommenti As New FunzioniCommenti(Login)
            ' The stored note is read first for two reasons: to reject a key that matches no note,
            ' and to learn which packing list it belongs to, because the caller passes only the
            ' note key.
            Dim DatiNota As FunzioniCommenti.Nota = RecuperaNotaTestataPackingList(DBdata, DBdataTran, ChiaveNota, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A Chiave of zero or less is treated as no note found.
            If DatiNota.Chiave <= 0 Then Throw New Exception("er_RecuperaNotaTestataPackingList")
            Dim DescrCampiModificare As New System.Collections.Specialized.StringCollection
            ' Besides the text, only KNOTAORIGINE is rewritten; the note stays attached to the
            ' same packing list.
            DescrCampiModificare.Add("KNOTAORIGINE=" & kNotaOrigine)
            If Not FunCommenti.ModificaCommento(DBdata, DBdataTran, "dt_pklist_head_note", ChiaveNota, Nota, DescrCampiModificare, False, True) Then Throw New Exception("er_ModificaCommento")
            If IfAggiornaTestataPackingList Then
                ' The packing list key comes from the note as it was read before the edit, under
                ' the CHIAVEPACKINGLIST field.
                If Not AggiornaTestataPackingList(DBdata, DBdataTran, DatiNota.CampiCodice("CHIAVEPACKINGLIST")) Then Throw New Exception("er_AggiornaTestataPackingList")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    
 ''' <summary>
 ''' Deletes one header note in its own transaction, optionally refreshing the header, and returns
 ''' False after rollback on any failure.
 ''' </summary>
 Public Function EliminaNotaTestataPackingList(ByVal ChiaveNota As Integer, ByVal IfAggiornaTestataPackingList As Boolean) As Boolean
        Dim DbDataR As New OdbcConnection
        Dim DbTran As OdbcTransaction = Nothing
        Try
        DbDataR.ConnectionString = Login.DBAziendaString
            DbDataR.Open()
            DbTran = DbDataR.BeginTransaction
             If Not EliminaNotaTestataPackingList(DbDataR, DbTran, ChiaveNota, IfAggiornaTestataPackingList) Then Throw New Exception("er_EliminaNotaTestataPackingList")
            DbTran.Commit()
            DbDataR.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DbTran Is Nothing Then DbTran.Rollback()
            Return False
        Finally
            If Not DbDataR.State = ConnectionState.Closed Then DbDataR.Close()
        End Try
    End Function
    
    ''' <summary>
    ''' Private and declared without a return type, like the edit overload, so the wrapper reads its
    ''' Object result as a Boolean.
    ''' </summary>
    Private Function EliminaNotaTestataPackingList(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal IfAggiornaTestataPackingList As Boolean)
        Try
            Dim FunCommenti As New FunzioniCommenti(Login)
            ' The note must be read before deletion: once it is gone, its CHIAVEPACKINGLIST could
            ' no longer be recovered for the header update.
            Dim DatiNota As FunzioniCommenti.Nota = RecuperaNotaTestataPackingList(DBdata, DBdataTran, ChiaveNota, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If DatiNota.Chiave <= 0 Then Throw New Exception("er_RecuperaNotaTestataPackingList")
            Dim DescrCampiEliminare As New System.Collections.Specialized.StringCollection
            ' The key is written quoted, so note 7 gives the condition CHIAVE='7'.
            DescrCampiEliminare.Add("CHIAVE='" & ChiaveNota & "'")
            If Not FunCommenti.EliminaCommento(DBdata, DBdataTran, "dt_pklist_head_note", DescrCampiEliminare) Then Throw New Exception("er_eliminanota")
            If IfAggiornaTestataPackingList Then
                If Not AggiornaTestataPackingList(DBdata, DBdataTran, DatiNota.CampiCodice("CHIAVEPACKINGLIST")) Then Throw New Exception("er_AggiornaTestataPackingList")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    
    
    ''' <summary>
    ''' Sets or clears the INVIATO flag of one packing list header in a dedicated transaction,
    ''' committing only if the inner overload succeeds.
    ''' </summary>
    Public Function SettaFlagInviato(ByVal ChiavePkList As Integer,ByVal NewStato as Boolean) As Boolean
     Dim DbDataR As New OdbcConnection
        Dim DbTran As OdbcTransaction = Nothing
        Try
        DbDataR.ConnectionString = Login.DBAziendaString
            DbDataR.Open()
            DbTran = DbDataR.BeginTransaction
             If Not SettaFlagInviato(DbDataR, DbTran, ChiavePkList,NewStato) Then Throw New Exception("er_SettaFlagInviatoDocFlusso")
            DbTran.Commit()
            DbDataR.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DbTran Is Nothing Then DbTran.Rollback()
            Return False
        Finally
            If Not DbDataR.State = ConnectionState.Closed Then DbDataR.Close()
        End Try
    End Function
    
    ''' <summary>
    ''' Builds the condition CHIAVE=&lt;key&gt; on dt_pklist_head and asks Utility.SetFlag to write
    ''' NewStato into INVIATO within the caller's transaction.
    ''' </summary>
    Public Function SettaFlagInviato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiavePkList As Integer,ByVal NewStato as Boolean) As Boolean
        Try 
            Dim DescrizioniCampiObbligatorio As New System.Collections.Specialized.StringCollection
            DescrizioniCampiObbligatorio.Add("CHIAVE" & "=" & ChiavePkList)
            ' Any result other than exactly 1 from SetFlag is treated as failure, which leads the
            ' wrapper to roll back.
            If Not Utility.SetFlag(DBdata, DBdataTran, "dt_pklist_head",NewStato, "INVIATO", DescrizioniCampiObbligatorio) = 1 Then Throw New Exception("er_SetFlag")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    
    ''' <summary>
    ''' Copies the DataRow currently under the enumerator into a new RigaPackingList, reading each
    ''' column by name. The caller must already have called MoveNext. A missing column, or a value
    ''' that cannot be converted to the field's type, raises an error; the error is logged and the
    ''' whole result becomes Nothing rather than a partly filled structure.
    ''' </summary>
    Private Function RiempiStrutturaRigaPackingList(ByVal RigheDati As IEnumerator) As RigaPackingList
        Try
            RiempiStrutturaRigaPackingList = New RigaPackingList
            With RiempiStrutturaRigaPackingList

                .Chiave = RigheDati.Current("CHIAVE")
                .ChiavePackingList = RigheDati.Current("CHIAVEPACKINGLIST")
                .ChiaveAllestimento = RigheDati.Current("CHIAVEALLESTIMENTO")
                .ChiaveRigaAllestimento = RigheDati.Current("CHIAVERIGAALLESTIMENTO")
                .TipoDDT = RigheDati.Current("TIPODDT")
                .ChiaveDDT = RigheDati.Current("CHIAVEDDT")
                .ChiaveRigaDDT = RigheDati.Current("CHIAVERIGADDT")
                .CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
                .DescrizioneProdotto = RigheDati.Current("DESCRIZIONEPRODOTTO")
                .TipoRiga = RigheDati.Current("TIPORIGA")
                .QuantitaOrigine = RigheDati.Current("QUANTITAORIGINE")
                .NumPalletDa = RigheDati.Current("NUMPALLETDA")
                .NumPalletA = RigheDati.Current("NUMPALLETA")
                .TipoPallet = RigheDati.Current("TIPOPALLET")
                .ChiaveImballo = RigheDati.Current("CHIAVEIMBALLO")
                .GruppoImballo = RigheDati.Current("GRUPPOIMBALLO")
                .ComponenteImballo = RigheDati.Current("COMPONENTEIMBALLO")
                .CapacitaImballo = RigheDati.Current("CAPACITAIMBALLO")
                .NumImballoDa = RigheDati.Current("NUMIMBALLODA")
                .NumImballoA = RigheDati.Current("NUMIMBALLOA")
                .QuantitaAssociata = RigheDati.Current("QUANTITAASSOCIATA")
                .UMPeso = RigheDati.Current("UMPESO")
                .PesoNetto = RigheDati.Current("PESONETTO")
                .PesoLordo = RigheDati.Current("PESOLORDO")
                .DimLunImballo = RigheDati.Current("DIMLUNIMBALLO")
                .DimLarImballo = RigheDati.Current("DIMLARIMBALLO")
                .DimAltImballo = RigheDati.Current("DIMALTIMBALLO")
                .DimensioniImballo = RigheDati.Current("DIMENSIONIIMBALLO")
                .VolumeImballo = RigheDati.Current("VOLUMEIMBALLO")
                .DimLunPallet = RigheDati.Current("DIMLUNPALLET")
                .DimLarPallet = RigheDati.Current("DIMLARPALLET")
                .DimAltPallet = RigheDati.Current("DIMALTPALLET")
                .DimensioniPallet = RigheDati.Current("DIMENSIONIPALLET")
                .VolumePallet = RigheDati.Current("VOLUMEPALLET")
                .PesoPallet = RigheDati.Current("PESOPALLET")
                .CodIndiCons = RigheDati.Current("CODINDICONS")

            End With
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    
    ''' <summary>
    ''' Loads a row by its CHIAVE on a short-lived connection without a transaction, and gives
    ''' Nothing when the row is not found or on error.
    ''' </summary>
    Public Function RecuperaRigaPackingList(ByVal ChiaveRiga As Integer) As RigaPackingList

        Dim DbDataR As New OdbcConnection
        Try
            DbDataR.ConnectionString = Login.DBAziendaString
            DbDataR.Open()
            RecuperaRigaPackingList = RecuperaRigaPackingList(DbDataR, Nothing, ChiaveRiga)
            DbDataR.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DbDataR.State = ConnectionState.Closed Then DbDataR.Close()
        End Try

    End Function
    
    ''' <summary>
    ''' Convenience overload for callers holding an open connection but no transaction; it passes
    ''' Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaRigaPackingList(ByRef DBdata As OdbcConnection, ByVal ChiaveRiga As Integer) As RigaPackingList
        Try
            Return RecuperaRigaPackingList(DBdata, Nothing, ChiaveRiga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    
    ''' <summary>
    ''' Core row lookup by CHIAVE. The integer key is concatenated into the SQL, so 15 gives "SELECT
    ''' * FROM dt_pklist_rows WHERE CHIAVE=15".
    ''' </summary>
    Public Function RecuperaRigaPackingList(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer) As RigaPackingList
        Try
            Dim Condizione As String = "SELECT * FROM dt_pklist_rows WHERE CHIAVE=" & ChiaveRiga


            Dim Command As OdbcCommand
            ' A command run on a connection with an open transaction must be enlisted in it. The
            ' transaction is attached only when one is supplied.
            If DBdataTran Is Nothing Then
                Command = New OdbcCommand(Condizione, DBdata)
            Else
                Command = New OdbcCommand(Condizione, DBdata, DBdataTran)
            End If
            Dim myDataAdapter As New OdbcDataAdapter(Command)
            Dim myData As New DataTable
            myDataAdapter.Fill(myData)
            Dim RigheDati As IEnumerator = myData.Rows.GetEnumerator


            ' Starts from Nothing, so an empty result returns Nothing rather than an empty
            ' structure.
            RecuperaRigaPackingList = Nothing
            ' Each pass overwrites the result, so if several rows matched, the last one read would
            ' be returned.
            While RigheDati.MoveNext
                RecuperaRigaPackingList = RiempiStrutturaRigaPackingList(RigheDati)
            End While

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    
     ''' <summary>
     ''' Looks up the packing list row linked to a given allestimento row, on its own connection and
     ''' without a transaction.
     ''' </summary>
     Public Function RecuperaRigaPackingListDaChiaveRigaAllestimento(ByVal ChiaveRigaAllestimento As Integer) As RigaPackingList

        Dim DbDataR As New OdbcConnection
        Try
            DbDataR.ConnectionString = Login.DBAziendaString
            DbDataR.Open()
            RecuperaRigaPackingListDaChiaveRigaAllestimento = RecuperaRigaPackingListDaChiaveRigaAllestimento(DbDataR, Nothing, ChiaveRigaAllestimento)
            DbDataR.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DbDataR.State = ConnectionState.Closed Then DbDataR.Close()
        End Try

    End Function
    
    ''' <summary>
    ''' Overload for an already open connection without a transaction; Nothing is passed on as the
    ''' transaction.
    ''' </summary>
    Public Function RecuperaRigaPackingListDaChiaveRigaAllestimento(ByRef DBdata As OdbcConnection, ByVal ChiaveRigaAllestimento As Integer) As RigaPackingList
        Try
            Return RecuperaRigaPackingListDaChiaveRigaAllestimento(DBdata, Nothing, ChiaveRigaAllestimento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    
    ''' <summary>
    ''' Same query and mapping as the lookup by CHIAVE, filtered on CHIAVERIGAALLESTIMENTO. For
    ''' example, 9 gives "WHERE CHIAVERIGAALLESTIMENTO=9".
    ''' </summary>
    Public Function RecuperaRigaPackingListDaChiaveRigaAllestimento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaAllestimento As Integer) As RigaPackingList
        Try
            Dim Condizione As String = "SELECT * FROM dt_pklist_rows WHERE CHIAVERIGAALLESTIMENTO=" & ChiaveRigaAllestimento

            Dim Command As OdbcCommand
            If DBdataTran Is Nothing Then
                Command = New OdbcCommand(Condizione, DBdata)
            Else
                Command = New OdbcCommand(Condizione, DBdata, DBdataTran)
            End If
            Dim myDataAdapter As New OdbcDataAdapter(Command)
            Dim myData As New DataTable
            myDataAdapter.Fill(myData)
            Dim RigheDati As IEnumerator = myData.Rows.GetEnumerator


            ' Without an ORDER BY, if several rows share the allestimento key, the row returned is
            ' the last one the driver delivers.
            RecuperaRigaPackingListDaChiaveRigaAllestimento = Nothing
            While RigheDati.MoveNext
                RecuperaRigaPackingListDaChiaveRigaAllestimento = RiempiStrutturaRigaPackingList(RigheDati)
            End While

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    
     ''' <summary>
     ''' Looks up the packing list row for a DDT row key and DDT type, using its own connection and
     ''' passing Nothing as the transaction.
     ''' </summary>
     Public Function RecuperaRigaPackingListDaKRigaDDT(ByVal KRigaDDT As Integer,ByVal TipoDDT as TelnoVan.TelnoVan.TipoDDT) As RigaPackingList

        Dim DbDataR As New OdbcConnection
        Try
            DbDataR.ConnectionString = Login.DBAziendaString
            DbDataR.Open()
            RecuperaRigaPackingListDaKRigaDDT = RecuperaRigaPackingListDaKRigaDDT(DbDataR, Nothing, KRigaDDT,TipoDDT)
            DbDataR.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DbDataR.State = ConnectionState.Closed Then DbDataR.Close()
        End Try

    End Function
    
    ''' <summary>
    ''' Overload for an open connection without a transaction; it forwards both the key and the DDT
    ''' type with Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaRigaPackingListDaKRigaDDT(ByRef DBdata As OdbcConnection, ByVal KRigaDDT As Integer,ByVal TipoDDT as TelnoVan.TelnoVan.TipoDDT) As RigaPackingList
        Try
            Return RecuperaRigaPackingListDaKRigaDDT(DBdata, Nothing, KRigaDDT,TipoDDT)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    
    
End Class
