' Manages invoice cost rows in an_prod_cesp_cost and the depreciation built on them. It can group
' several costs under a new grouping key and recompute depreciation on their combined total, undo
' a grouping, delete one cost or every cost of a practice activity, and mark a cost as analysed
' while updating its asset's values. Each public operation has two overloads. One opens its own
' connection and transaction, calls the overload that takes DBdata/DBdataTran, and commits or
' rolls back according to the Boolean it returns. The inner overloads throw only internally, log,
' and return False, leaving rollback to their caller, so chained steps such as delete, ungroup and
' recalculate all share one transaction. With UsaDitta set, the queries built here are narrowed to
' rows whose DITTA is null, empty or Login.Azienda.
Imports System
Imports System.Net.Mail.MailMessage
Imports System.Collections
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports TelnoVan
Imports System.Data
Imports System.Data.Odbc
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports ExtensionMethods
Partial Public Class FunzioniCespiti

#Region "Gestione CostiFattura"
    ''' <summary>
    ''' Groups the costs whose keys are listed in ListaChiavi. It takes a new grouping key, deletes
    ''' each cost's individual depreciation and sums each value times its quantity. It then stamps
    ''' all rows with the capitalised flag, DataCompetenza and the new key. When Capitalizzato is
    ''' set, it recalculates depreciation for the group total on the resolved asset. It opens no
    ''' transaction of its own, so a False return must be followed by a rollback in the caller to
    ''' undo the partial updates.
    ''' </summary>
    Public Function RaggruppaCostiFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ListaChiavi As String, ByVal DataCompetenza As Integer, ByVal Capitalizzato As Boolean, ByVal UsaDitta As Boolean, ByVal ListaParametriCespiti As Dictionary(Of String, String)) As Boolean
        Try
            ' recupero la nuova chiave di costo fattura
            Dim ChiaveRaggruppamento As Integer = 0
            Dim strSQl As String
            ' The new grouping key is one more than the highest key already stored within the
            ' company filter: a current maximum of 41 gives 42. The key is only claimed when the
            ' UPDATE below writes it.
            strSQl = "SELECT MAX(CHIAVERAGGRUPPAMENTO) FROM an_prod_cesp_cost"
            If UsaDitta Then
                strSQl = strSQl & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            End If
            Dim odbcComm5 As OdbcCommand = New OdbcCommand(strSQl, DBdata, DBdataTran)
            ' The single ? placeholder is bound positionally. A null Login.Azienda is sent as an
            ' empty string, so only rows with null or empty DITTA match.
            If UsaDitta Then odbcComm5.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Integer.TryParse(odbcComm5.ExecuteScalar(), ChiaveRaggruppamento)
            ChiaveRaggruppamento += 1

            Dim Totale As Decimal
            Totale = 0
            Dim CespiteRaggruppamento As String
            CespiteRaggruppamento = ""
            ' modifico gli elementi raggruppati
            Dim Anno As Integer
            Dim AnnoCosto As Integer
            ' The same comma-separated string is reused verbatim in the IN clause below, so it
            ' must hold plain integers. Any piece that CInt cannot convert throws, and the method
            ' returns False.
            Dim lstChiave() As String = ListaChiavi.Split(",")
            For x As Integer = 0 To lstChiave.Length - 1
                Dim Chiave As Integer = CInt(lstChiave(x))
                Dim stCostoFattura As CostoFattura = RecuperaCostoFattura(DBdata, DBdataTran, Chiave, UsaDitta)
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                If stCostoFattura.Chiave <= 0 Then
                    ' A returned key of zero or less is how RecuperaCostoFattura signals that the
                    ' cost was not found.
                    Throw New Exception("er_RecuperaCostoFattura_" & Chiave)
                End If
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                If Not EliminaAmmortamentiDaCostoFattura(DBdata, DBdataTran, Chiave, UsaDitta, ListaParametriCespiti, 0) Then
                    Throw New Exception("er_EliminaAmmortamentiDaCostoFattura_" & Chiave)
                End If
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                Dim Quantita As Integer = 1
                If stCostoFattura.Quantita >= 1 Then
                    Quantita = Convert.ToInt32(stCostoFattura.Quantita)
                End If
                Totale += (stCostoFattura.Valore * Quantita)
                ' Only the last listed cost's asset is kept, so the recalculation below targets
                ' that asset for the whole group.
                CespiteRaggruppamento = stCostoFattura.Cespite
            Next
            ' DataCompetenza is read as a yyyyMMdd number, and its first four digits give the
            ' year: 20240315 yields 2024. The same year is used both as the start year and as the
            ' cost year.
            Anno = CInt(DataCompetenza.ToString.Substring(0, 4))
            AnnoCosto = CInt(DataCompetenza.ToString.Substring(0, 4))

            strSQl = "UPDATE an_prod_cesp_cost SET CAPITALIZZATO=" & Utility.Convert_BooleanToInt(Capitalizzato) & ","
            strSQl = strSQl & " DATACOMPETENZA=" & DataCompetenza & ","
            strSQl = strSQl & " CHIAVERAGGRUPPAMENTO=" & ChiaveRaggruppamento
            strSQl = strSQl & " WHERE CHIAVE IN (" & ListaChiavi & ")"
            If UsaDitta Then
                strSQl = strSQl & " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            End If
            Dim odbcComm4 As OdbcCommand = New OdbcCommand(strSQl, DBdata, DBdataTran)
            If UsaDitta Then odbcComm4.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            ' The number of updated rows must equal the number of listed keys. For "5,7,9" three
            ' rows must change. A duplicate such as "5,5" counts two keys but updates one row, and
            ' a key excluded by the company filter also makes the counts differ; both cases throw.
            If odbcComm4.ExecuteNonQuery() <> lstChiave.Count() Then
                Throw New Exception("er_Update_Raggruppamento_" & ListaChiavi)
            End If


            ' ricalcolo gli ammortamenti del cespite
            If Capitalizzato Then
                Dim CespiteChiave As String = ""
                Dim CespiteCodice As String = ""

                ' If the asset appears as a component in a bill of materials, depreciation is
                ' keyed on its first parent, while CespiteCodice keeps the component code.
                ' Otherwise both hold the asset itself.
                Dim FunzDist As New FunzioniDistintaBase(Login)
                Dim lstPadri As ArrayList = FunzDist.RecuperaPadri(DBdata, DBdataTran, CespiteRaggruppamento, 0)
                If lstPadri.Count > 0 Then
                    Dim DB As FunzioniDistintaBase.DistintaBase = lstPadri.Item(0)
                    CespiteChiave = DB.Padre
                    CespiteCodice = CespiteRaggruppamento
                Else
                    CespiteChiave = CespiteRaggruppamento
                    CespiteCodice = CespiteRaggruppamento
                End If
                ' prelevo il cespite
                Dim Cespite As Cespite = PrelevaCespite(DBdata, DBdataTran, CespiteChiave, UsaDitta, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                ' An empty CodiceProdotto means the asset was not found. The recalculation is then
                ' skipped and the method still returns True.
                If Cespite.CodiceProdotto <> "" Then
                    Dim PercentualeAmmortamento As Decimal = 0
                    Dim PercentualeAmmortamentoPrimoAnno As Decimal = 0
                    ' recupero la percentuale di ammortamento del cespite
                    RecuperaPercentualeAmmortamentoDaCespite(DBdata, DBdataTran, CespiteChiave, UsaDitta, PercentualeAmmortamento, PercentualeAmmortamentoPrimoAnno)
                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    If PercentualeAmmortamento < 0 Then
                        Throw New Exception("er_RecuperaPercentualeAmmortamentoDaCespite_" & CespiteChiave)
                    End If
                    If PercentualeAmmortamentoPrimoAnno < 0 Then
                        Throw New Exception("er_RecuperaPercentualeAmmortamentoDaCespite_" & CespiteChiave)
                    End If
                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    ' ricalcolo ex novo gli ammortamenti
                    If Not RicalcolaAmmortamenti(DBdata, DBdataTran, 0, 0, CespiteChiave, CespiteCodice, Anno, Totale, PercentualeAmmortamento, PercentualeAmmortamentoPrimoAnno, AnnoCosto, System.DateTime.Now.Year, ChiaveRaggruppamento, UsaDitta, ListaParametriCespiti) Then
                        Throw New Exception("er_RicalcolaAmmortamenti_DaRaggruppamento_" & ListaChiavi)
                    End If
                End If
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            End If
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

            Return True
        Catch ex As Exception
            ' Failures are logged and reported only through the False return; callers check it and
            ' roll back.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point: opens a connection on the company database and a transaction, runs
    ''' the ungrouping in it, and commits only if every step succeeded.
    ''' </summary>
    Public Function AnnullaRaggruppamentoCostiFattura(ByVal ChiaveRaggruppamento As Integer, ByVal UsaDitta As Boolean, ByVal ListaParametriCespiti As Dictionary(Of String, String)) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If Not AnnullaRaggruppamentoCostiFattura(DBdata, DBdataTran, ChiaveRaggruppamento, UsaDitta, ListaParametriCespiti) Then
                Throw New Exception("er_AnnullaRaggruppamentoCostiFattura_" & ChiaveRaggruppamento)
            End If
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                ' Any step failing, including the ungrouping returning False, undoes everything
                ' done in the transaction.
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on every path, including an error raised before or during
            ' BeginTransaction.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Undoes a grouping inside the caller's transaction. It deletes the group's depreciation,
    ''' recalculates depreciation separately for each capitalised cost that was in the group, and
    ''' then resets the costs' grouping key to 0. The costs are fetched by grouping key before the
    ''' key is cleared; clearing it first would leave the loop with nothing to rebuild.
    ''' </summary>
    Public Function AnnullaRaggruppamentoCostiFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRaggruppamento As Integer, ByVal UsaDitta As Boolean, ByVal ListaParametriCespiti As Dictionary(Of String, String)) As Boolean
        Try
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' elimino l'ammortamento generato dall'elemento del raggroupamento
            If Not EliminaAmmortamentiDaRaggruppamento(DBdata, DBdataTran, ChiaveRaggruppamento, UsaDitta, ListaParametriCespiti) Then
                Throw New Exception("er_EliminaAmmortamentiDaRaggruppamento_" & ChiaveRaggruppamento)
            End If
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' ricalcolo gli ammortamenti dei costi non più raggruppati
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim ListaCosti As ArrayList = RecuperaListaCostiFatturaDaChiaveRaggruppamento(DBdata, DBdataTran, ChiaveRaggruppamento, UsaDitta)
            For Each stCostoFattura As CostoFattura In ListaCosti
                ' Non-capitalised costs of the group are left without depreciation once the
                ' group's depreciation is gone.
                If stCostoFattura.Capitalizzato Then
                    Dim CespiteChiave As String = ""
                    Dim CespiteCodice As String = ""

                    Dim FunzDist As New FunzioniDistintaBase(Login)
                    ' Same parent resolution as in the grouping: the first bill-of-materials
                    ' parent becomes the depreciation key, and the component stays as the code.
                    Dim lstPadri As ArrayList = FunzDist.RecuperaPadri(DBdata, DBdataTran, stCostoFattura.Cespite, 0)
                    If lstPadri.Count > 0 Then
                        Dim DB As FunzioniDistintaBase.DistintaBase = lstPadri.Item(0)
                        CespiteChiave = DB.Padre
                        CespiteCodice = stCostoFattura.Cespite
                    Else
                        CespiteChiave = stCostoFattura.Cespite
                        CespiteCodice = stCostoFattura.Cespite
                    End If
                    ' prelevo il cespite
                    Dim Cespite As Cespite = PrelevaCespite(DBdata, DBdataTran, CespiteChiave, UsaDitta, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                    If Cespite.CodiceProdotto <> "" Then
                        Dim PercentualeAmmortamento As Decimal = 0
                        Dim PercentualeAmmortamentoPrimoAnno As Decimal = 0
                        ' recupero la percentuale di ammortamento del cespite
                        RecuperaPercentualeAmmortamentoDaCespite(DBdata, DBdataTran, CespiteChiave, UsaDitta, PercentualeAmmortamento, PercentualeAmmortamentoPrimoAnno)
                        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                        If PercentualeAmmortamento < 0 Then
                            Throw New Exception("er_RecuperaPercentualeAmmortamentoDaCespite_" & CespiteChiave)
                        End If
                        If PercentualeAmmortamentoPrimoAnno < 0 Then
                            ' As in the grouping, negative percentages mean the lookup failed, and
                            ' that failure aborts the whole ungrouping.
                            Throw New Exception("er_RecuperaPercentualeAmmortamentoPrimoAnnoDaCespite_" & CespiteChiave)
                        End If
                        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                        ' ricalcolo ex novo gli ammortamenti
                        If Not RicalcolaAmmortamentiCespite_DaCostoFattura(DBdata, DBdataTran, CespiteChiave, CespiteCodice, PercentualeAmmortamento, PercentualeAmmortamentoPrimoAnno, System.DateTime.Now.Year, stCostoFattura, UsaDitta, ListaParametriCespiti) Then
                            Throw New Exception("er_RicalcolaAmmortamentiCespite_DaCostoFattura" & stCostoFattura.Chiave)
                        End If
                        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    End If
                End If
            Next
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' setto la chiave di raggruppamento a 0
            Dim stlColWhere As New Specialized.StringCollection
            ' The conditions passed to Utility.SetFlag select every row of the group. Here the
            ' company is written into the SQL text as a quoted literal, not a parameter.
            stlColWhere.Add("CHIAVERAGGRUPPAMENTO=" & ChiaveRaggruppamento)
            If UsaDitta Then stlColWhere.Add(" (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') ")
            ' per ora non gestisco il logicdelete
            If Utility.SetFlag(DBdata, DBdataTran, "an_prod_cesp_cost", 0, "CHIAVERAGGRUPPAMENTO", stlColWhere) <= 0 Then
                Throw New Exception("er_SetFlag_CHIAVERAGGRUPPAMENTO=0_" & ChiaveRaggruppamento)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone delete: wraps the transactional overload in its own connection and transaction,
    ''' committing only on success.
    ''' </summary>
    Public Function EliminaCostoFattura(ByVal Chiave As Integer, ByVal UsaDitta As Boolean, ByVal ListaParametriCespiti As Dictionary(Of String, String)) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If Not EliminaCostoFattura(DBdata, DBdataTran, Chiave, UsaDitta, ListaParametriCespiti) Then
                Throw New Exception("Er_Delete")
            End If
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes one cost inside the caller's transaction. It refuses closed costs (Chiusura),
    ''' ungroups the cost first if it is grouped, removes its depreciation, deletes exactly one row,
    ''' and then updates the asset's capitalised state. Chiave is passed ByRef but is not modified
    ''' here.
    ''' </summary>
    Public Function EliminaCostoFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef Chiave As Integer, ByVal UsaDitta As Boolean, ByVal ListaParametriCespiti As Dictionary(Of String, String)) As Boolean
        Try
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' controllo che esista
            Dim CostoFattura As CostoFattura = RecuperaCostoFattura(DBdata, DBdataTran, Chiave, UsaDitta)
            '''''''''''''''''''''''''''''''''''''''''''''''''''''
            If CostoFattura.Chiave <= 0 Then
                Throw New Exception("er_RecuperaCostoFattura_" & Chiave)
            End If
            '''''''''''''''''''''''''''''''''''''''''''''''''''''
            If CostoFattura.Chiusura Then
                Throw New Exception("CostoFattura_" & Chiave & " : CHIUSURA=true. non è possibile eliminare il costo")
            End If
            ' elimino il raggruppamento
            If CostoFattura.ChiaveRaggruppamento > 0 Then
                If Not AnnullaRaggruppamentoCostiFattura(DBdata, DBdataTran, CostoFattura.ChiaveRaggruppamento, UsaDitta, ListaParametriCespiti) Then
                    Throw New Exception("er_AnnullaRaggruppamentoCostiFattura_" & CostoFattura.ChiaveRaggruppamento)
                End If
            End If
            ' elimino gli ammortamenti del costoFattura corrente, anche quelli ricreati dall'annullamento del raggruppamento
            If Not EliminaAmmortamentiDaCostoFattura(DBdata, DBdataTran, CostoFattura.Chiave, UsaDitta, ListaParametriCespiti) Then
                Throw New Exception("er_EliminaAmmortamentiDaCostoFattura_" & CostoFattura.Chiave)
            End If
            ' elimino il costofattura
            Dim stlColWhere As New Specialized.StringCollection
            stlColWhere.Add("CHIAVE=" & Chiave)
            If UsaDitta Then stlColWhere.Add(" (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') ")

            ' Exactly one row must be deleted; zero or several rows abort, and the caller rolls
            ' back.
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_prod_cesp_cost", stlColWhere, True) <> 1 Then
                Throw New Exception("ErrDelete")
            End If
            ' se il costo è capitalizzato metto l'importo a 0
            If Not AggiornaCapitalizzatoCespite(DBdata, DBdataTran, CostoFattura.Cespite, UsaDitta) Then
                Throw New Exception("er_AggiornaCapitalizzatocespite_" & CostoFattura.Cespite)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    Public Function EliminaCostiFatturaDaChiaveAttivita(ByVal ChiavePratica As Integer, ByVal ChiaveAttivitaPratica As Integer, ByVal UsaDitta As Boolean, ByVal ListaParametriCespiti As Dictionary(Of String, String)) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If Not EliminaCostiFatturaDaChiaveAttivita(DBdata, DBdataTran, ChiavePratica, ChiaveAttivitaPratica, UsaDitta, ListaParametriCespiti) Then
                Throw New Exception("Er_Delete")
            End If
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes every cost linked to a practice and one of its activities, within the caller's
    ''' transaction. If no cost matches, it returns True without changing anything.
    ''' </summary>
    Public Function EliminaCostiFatturaDaChiaveAttivita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiavePratica As Integer, ByVal ChiaveAttivitaPratica As Integer, ByVal UsaDitta As Boolean, ByVal ListaParametriCespiti As Dictionary(Of String, String)) As Boolean
        Try
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim Sql As String
            ' The two practice keys are integers joined into the SQL text; only the company value
            ' goes through a parameter.
            Sql = "SELECT CHIAVE FROM an_prod_cesp_cost WHERE CHIAVEPRATICA=" & ChiavePratica & " AND CHIAVEATTIVITAPRATICA=" & ChiaveAttivitaPratica
            If UsaDitta Then
                Sql = Sql & " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            End If
            Dim Comando As New OdbcCommand(Sql, DBdata, DBdataTran)
            If UsaDitta Then Comando.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Dim ListaChiavi As New List(Of Integer)
            ' All keys are read and the reader is disposed before any deletion, so no other
            ' command runs on the connection while the reader is open.
            Using Reader As OdbcDataReader = Comando.ExecuteReader
                While Reader.Read
                    ListaChiavi.Add(CInt(Reader("CHIAVE")))
                End While
            End Using
            For Each Chiave As Integer In ListaChiavi
                ' The first failed deletion stops the loop. Deletions already made stay in the
                ' transaction until the caller rolls it back.
                If Not EliminaCostoFattura(DBdata, DBdataTran, Chiave, UsaDitta, ListaParametriCespiti) Then
                    Throw New Exception("er_EliminaCostoFattura_" & Chiave)
                End If
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone analysis: runs the transactional overload inside its own connection and
    ''' transaction and commits only on success.
    ''' </summary>
    Public Function AnalizzaCostoFattura(ByVal Chiave As Integer, ByVal Capitalizzato As Boolean, ByVal UsaDitta As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If Not AnalizzaCostoFattura(DBdata, DBdataTran, Chiave, Capitalizzato, UsaDitta) Then
                Throw New Exception("er_AnalizzaCostoFattura_" & Chiave)
            End If
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Runs the analysis on the caller's already open connection with no transaction, so each
    ''' statement takes effect on its own. The Finally block closes the caller's connection whether
    ''' or not the analysis succeeded.
    ''' </summary>
    Public Function AnalizzaCostoFattura(ByRef DBData As OdbcConnection, ByVal Chiave As Integer, ByVal Capitalizzato As Boolean, ByVal UsaDitta As Boolean) As Boolean
        Try
            If Not AnalizzaCostoFattura(DBData, Nothing, Chiave, Capitalizzato, UsaDitta) Then
                Throw New Exception("er_AnalizzaCostoFattura_" & Chiave)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Marks a cost as analysed. It first checks that the cost and its asset exist, then sets
    ''' ANALIZZATO to 1 on exactly one row. When Capitalizzato is set, it rewrites the asset with
    ''' the cost's value added to its total.
    ''' </summary>
    Public Function AnalizzaCostoFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef Chiave As Integer, ByVal Capitalizzato As Boolean, ByVal UsaDitta As Boolean) As Boolean
        Try
            Dim FunzioniProdotto As New FunzioniProdotti(Login)
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' controllo che esista
            Dim CostoFattura As CostoFattura = RecuperaCostoFattura(DBdata, DBdataTran, Chiave, UsaDitta)
            '''''''''''''''''''''''''''''''''''''''''''''''''''''
            If CostoFattura.Chiave <= 0 Then
                Throw New Exception("er_RecuperaCostoFattura_" & Chiave)
            End If
            '''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' controllo il cespite
            Dim Cespite As Cespite = PrelevaCespite(DBdata, DBdataTran, CostoFattura.Cespite, UsaDitta)
            ' An empty CodiceProdotto means the cost's asset was not found, which aborts the
            ' analysis before the flag is set.
            If Cespite.CodiceProdotto = "" Then
                Throw New Exception("er_PrelevaCespite_" & CostoFattura.Cespite)
            End If
            ''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' setto il flag di analizzato a 1
            Dim stlColWhere As New Specialized.StringCollection
            stlColWhere.Add("CHIAVE=" & CostoFattura.Chiave)
            If UsaDitta Then stlColWhere.Add(" (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') ")
            ' The flag update must hit exactly one row; any other count is treated as a failure.
            If Utility.SetFlag(DBdata, DBdataTran, "an_prod_cesp_cost", 1, "ANALIZZATO", stlColWhere) <> 1 Then
                Throw New Exception("ER_SetAnalizzato_CostoFattura_" & CostoFattura.Chiave)
            End If
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If Capitalizzato Then
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''
                Dim AnnoAcquisto As Integer = 0
                Dim ValorePrimario As Decimal = 0
                Dim ValoreAcquisto As Decimal = 0
                Dim AnnoPrimario As Integer = 0
                Dim AnnoCompetenza As Integer = 0
                Dim ValoreContabile As Decimal = 0
                Dim Totale As Decimal = 0
                ' Only when the asset has neither a purchase value nor a purchase year does the
                ' cost seed the asset's initial data. For example, DataFattura "20230610" with
                ' DataCompetenza "20240101" gives AnnoAcquisto 2023, AnnoCompetenza and
                ' AnnoPrimario 2024, and ValorePrimario and ValoreAcquisto equal to the cost's
                ' value. Otherwise these stay 0 when passed on. ParseExact throws if a date is not
                ' in the eight-digit form.
                If Cespite.ValoreAcquisto = 0 AndAlso Cespite.AnnoAcquisto = 0 Then
                    AnnoAcquisto = System.DateTime.ParseExact(CostoFattura.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).Year
                    ' se aggiungo il costoFattura senza il raggruppamento devo settare il valorePrimario e il ValoreAcquisto
                    ValorePrimario = CostoFattura.Valore
                    ValoreAcquisto = ValorePrimario
                    AnnoCompetenza = System.DateTime.ParseExact(CostoFattura.DataCompetenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).Year
                    AnnoPrimario = System.DateTime.ParseExact(CostoFattura.DataCompetenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).Year
                End If
                ' The cost's Valore is added to the asset's current total, with no quantity
                ' factor: a total of 1000 plus a cost of 250 gives 1250.
                Totale = Cespite.ValoreTotCespite + CostoFattura.Valore
                ' Every other field is copied from the asset as it was read, so that only the
                ' years, values and capitalised flag computed above change. ValoreContabile is
                ' always passed as 0 here.
                If Not ModificaCespite(DBdata, DBdataTran, Cespite.CodiceProdotto, Cespite.CodiceAlias1, Cespite.CodiceAlias2, Cespite.DescCespite, Cespite.Alienato <> 0, Cespite.DataAlienazione, Cespite.Matricola, Cespite.Categoria, Cespite.NormaCEE, Cespite.Marca, Cespite.Modello, Cespite.DataCostruzione, AnnoCompetenza, AnnoPrimario, Cespite.CategoriaContabile, Cespite.LineaProdotto, Cespite.UnitaProduttiva, AnnoAcquisto, ValorePrimario, ValoreAcquisto, ValoreContabile, Totale, Cespite.RifAcquisto, Cespite.Nota, Capitalizzato, Cespite.ImportoAlienazione, Cespite.RifAlienazione, UsaDitta, Cespite.DipendenteAssegnato, Cespite.DataAssegnazione, Cespite.Famiglia, Cespite.CespitePadre) Then
                    Throw New Exception("er_ModificaCespite_" & Cespite.CodiceProdotto)
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Gestione Polizze"
    ''' <summary>
    ''' Copies the enumerator's current row into an Ammortamento by column name, using late binding.
    ''' The caller must already have positioned the enumerator on a row. A missing column or a
    ''' failed conversion is logged, and Nothing is returned instead of a partial object.
    ''' </summary>
    Private Function RiempiStrutturaAmmortamento(ByVal RigheDati As IEnumerator) As Ammortamento
        Try
            Dim RigaAmmortamento As New Ammortamento
            RigaAmmortamento.Chiave = RigheDati.Current("CHIAVE")
            RigaAmmortamento.ChiaveAmmoOrigine = RigheDati.Current("CHIAVEAMMOORIGINE")
            RigaAmmortamento.ChiaveCostoFattura = RigheDati.Current("CHIAVECOSTOFATTURA")
            RigaAmmortamento.ChiaveRaggruppamento = RigheDati.Current("CHIAVERAGGRUPPAMENTO")
            RigaAmmortamento.Descrizione = RigheDati.Current("DESCRIZIONE")
            RigaAmmortamento.Cespite = RigheDati.Current("CESPITE")
            RigaAmmortamento.Componente = RigheDati.Current("COMPONENTE")
            RigaAmmortamento.Anno = RigheDati.Current("ANNO")
            RigaAmmortamento.AnnoCosto = RigheDati.Current("ANNOCOSTO")
            RigaAmmortamento.ValoreAcquisto = RigheDati.Current("VALOREACQUISTO")
            RigaAmmortamento.ValoreAmmortamento = RigheDati.Current("VALOREAMMORTAMENTO")
            RigaAmmortamento.ValoreFondo = RigheDati.Current("VALOREFONDO")
            RigaAmmortamento.ValoreResiduo = RigheDati.Current("VALORERESIDUO")
            RigaAmmortamento.ValoreResiduoAnnoPrecedente = RigheDati.Current("VALORERESIDUOANNOPRECEDENTE")
            RigaAmmortamento.PercentualeAmmortamento = RigheDati.Current("PERCENTUALEAMMORTAMENTO")
            RigaAmmortamento.Chiusura = RigheDati.Current("CHIUSURA")
            RigaAmmortamento.KregCont = RigheDati.Current("KREGCONT")
            Return RigaAmmortamento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Fetches one depreciation row by key on its own connection. Nothing is returned when an
    ''' exception reaches this method.
    ''' </summary>
    Public Function RecuperaAmmortamento(ByVal Chiave As Integer, ByVal UsaDitta As Boolean) As Ammortamento
        Dim Data As New OdbcConnection
        Try
            Data.ConnectionString = Login.DBAziendaString
            Data.Open()
            Dim RigaAmmortamento As Ammortamento
            ' The transaction is deliberately Nothing, so the inner lookup runs as a plain read
            ' outside any transaction.
            Dim trans As System.Data.Odbc.OdbcTransaction = Nothing
            RigaAmmortamento = RecuperaAmmortamento(Data, trans, Chiave, UsaDitta)
            Data.Close()
            Return RigaAmmortamento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Closes the connection on every path, including when Open or the lookup throws.
            If Data.State <> ConnectionState.Closed Then Data.Close()
        End Try
    End Function
#End Region

End Class
