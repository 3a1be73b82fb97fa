' Rolls costs up a tree of job-order detail rows and clears per-session rows from three work
' tables, all through ODBC inside a transaction. AggiornaCostiDeiPadri_CYVINOR sums the own and
' derived costs of a row's children into that row, then calls itself on that row's parent. When it
' reaches a row with an empty parent key, it passes that top row's job-order row key to
' AggiornaCostiRigheCommessa_CYVINOR, which writes totals into dt_commes_rows and then dt_commes.
' Each level writes before going up, so the next level reads the values just written in the same
' transaction. SbloccaRidistribuzioneCostiMagazzino has two overloads: one opens its own
' connection and transaction and commits or rolls back, and the other joins the caller's. Every
' method logs any exception through Utility.LogRecord and returns False instead of rethrowing.
Imports System.Drawing
Imports TelnoVan.TelnoVan

Imports Siberix
Imports PWKernel.FunzioniCommessa.Sottoconto

Imports OfficeOpenXml
Imports OfficeOpenXml.Style
Imports System.Net.Mail

Partial Public Class FunzioniCommessa


#Region "Metodi speciali"

    ''' <summary>
    ''' Recomputes the derived cost columns of the detail row whose CHIAVE is ChiavePadre from its
    ''' direct children, then climbs one parent per call. It uses the caller's transaction and
    ''' neither commits nor rolls back, so after a False return the caller must discard the writes
    ''' already made along the chain. A failure is logged by the level where it happens and once
    ''' more by each level above it.
    ''' </summary>
    Public Function AggiornaCostiDeiPadri_CYVINOR(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiavePadre As String) As Boolean
        Try
            ' Children are found by their CHIAVEPADRE; ChiavePadre & "" sends a Nothing key as an
            ' empty string rather than a null parameter.
            Dim StringaSelect As String = "SELECT * FROM dt_commes_detail WHERE CHIAVEPADRE=?"
            Dim Comando As New Odbc.OdbcCommand(StringaSelect, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("CHIAVEPADRE", ChiavePadre & "")
            Dim DataAdapterRighe As New Odbc.OdbcDataAdapter(Comando)
            Dim DataTableRighe As New DataTable
            'effettuo le query
            DataAdapterRighe.Fill(DataTableRighe)

            ' Accumulators for the parent's derived columns. With no children every sum stays 0,
            ' and the parent's derived columns are reset to 0.
            Dim CostoDerivatoAcquisti As Decimal = 0
            Dim CostoDerivatoContoLavoro As Decimal = 0
            Dim CostoDerivatoProduzione As Decimal = 0
            Dim CostoDerivatoMateriale As Decimal = 0
            Dim CostoDerivatoTotale As Decimal = 0

            ' The DaConf sums track only purchases, subcontracting and total; production and
            ' material have no DaConf counterpart in this method.
            Dim CostoDerivatoAcquistiDaConf As Decimal = 0
            Dim CostoDerivatoContoLavoroDaConf As Decimal = 0
            Dim CostoDerivatoTotaleDaConf As Decimal = 0

            'costo prodotto
            Dim Righe As IEnumerator(Of DataRow) = DataTableRighe.Rows.GetEnumerator
            While Righe.MoveNext
                CostoDerivatoAcquisti += Righe.Current.Item("COSTOACQUISTI")
                CostoDerivatoContoLavoro += Righe.Current.Item("COSTOCONTOLAVORO")
                CostoDerivatoProduzione += Righe.Current.Item("COSTOPRODUZIONE")
                CostoDerivatoMateriale += Righe.Current.Item("COSTOMATERIALE")
                CostoDerivatoTotale += Righe.Current.Item("TOTALECOSTOPROPRIO")

                ' Each child adds its derived columns as well as its own, so the parent gets the
                ' cost of the child's whole subtree as long as the child's derived values are
                ' current. Example: two children with COSTOACQUISTI 10 and 5 and
                ' COSTODERIVATOACQUISTI 2 and 0 give the parent COSTODERIVATOACQUISTI = 10 + 2 + 5
                ' + 0 = 17.
                CostoDerivatoAcquisti += Righe.Current.Item("COSTODERIVATOACQUISTI")
                CostoDerivatoContoLavoro += Righe.Current.Item("COSTODERIVATOCONTOLAVORO")
                CostoDerivatoProduzione += Righe.Current.Item("COSTODERIVATOPRODUZIONE")
                CostoDerivatoMateriale += Righe.Current.Item("COSTODERIVATOMATERIALE")
                CostoDerivatoTotale += Righe.Current.Item("TOTALECOSTODERIVATO")

                'solo derivato da conf
                CostoDerivatoAcquistiDaConf += Righe.Current.Item("COSTOACQUISTIDACONF")
                CostoDerivatoContoLavoroDaConf += Righe.Current.Item("COSTOCONTOLAVORODACONF")
                CostoDerivatoTotaleDaConf += Righe.Current.Item("TOTALECOSTOPROPRIODACONF")

                ' Same own-plus-derived pattern as above, restricted to the DaConf columns.
                CostoDerivatoAcquistiDaConf += Righe.Current.Item("COSTODERIVATOACQUISTIDACONF")
                CostoDerivatoContoLavoroDaConf += Righe.Current.Item("COSTODERIVATOCONTOLAVORODACONF")
                CostoDerivatoTotaleDaConf += Righe.Current.Item("TOTALECOSTODERIVATODACONF")

            End While

            ' If no row has CHIAVE equal to ChiavePadre, nothing is updated and no level above is
            ' visited. The method still returns True.
            StringaSelect = "SELECT COUNT(*) FROM dt_commes_detail WHERE CHIAVE=?"
            Comando = New Odbc.OdbcCommand(StringaSelect, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("CHIAVE", ChiavePadre & "")
            If Comando.ExecuteScalar > 0 Then
                'aggiorno il costo per il derivato 
                StringaSelect = "UPDATE dt_commes_detail SET "
                ' Sums are written as SQL literals. Decimal.ToString follows the current culture,
                ' so a comma decimal separator is replaced by a dot; for example 17,5 becomes
                ' 17.5. The default format adds no group separators, so the decimal separator is
                ' the only comma that can appear.
                StringaSelect &= " COSTODERIVATOACQUISTI = " & CostoDerivatoAcquisti.ToString.Replace(",", ".") & ","
                StringaSelect &= " COSTODERIVATOCONTOLAVORO = " & CostoDerivatoContoLavoro.ToString.Replace(",", ".") & ","
                StringaSelect &= " COSTODERIVATOPRODUZIONE = " & CostoDerivatoProduzione.ToString.Replace(",", ".") & ","
                StringaSelect &= " COSTODERIVATOMATERIALE = " & CostoDerivatoMateriale.ToString.Replace(",", ".") & ","
                StringaSelect &= " TOTALECOSTODERIVATO = " & CostoDerivatoTotale.ToString.Replace(",", ".") & ","

                StringaSelect &= " COSTODERIVATOACQUISTIDACONF = " & CostoDerivatoAcquistiDaConf.ToString.Replace(",", ".") & ","
                StringaSelect &= " COSTODERIVATOCONTOLAVORODACONF = " & CostoDerivatoContoLavoroDaConf.ToString.Replace(",", ".") & ","
                StringaSelect &= " TOTALECOSTODERIVATODACONF = " & CostoDerivatoTotaleDaConf.ToString.Replace(",", ".")

                StringaSelect &= " WHERE CHIAVE=?"
                Comando = New Odbc.OdbcCommand(StringaSelect, DBdata, DBdataTran)
                Comando.Parameters.AddWithValue("CHIAVE", ChiavePadre & "")
                ' An update that affects zero rows counts as failure and makes the method return
                ' False.
                If Comando.ExecuteNonQuery <= 0 Then
                    Throw New Exception("impossibile aggiornare il derivato del padre")
                End If

                ' The update above must come first, because the next level sums this row's derived
                ' columns within the same transaction and would otherwise read the old values.
                StringaSelect = "SELECT CHIAVEPADRE FROM dt_commes_detail WHERE CHIAVE=?"
                Comando = New Odbc.OdbcCommand(StringaSelect, DBdata, DBdataTran)
                Comando.Parameters.AddWithValue("CHIAVE", ChiavePadre & "")
                ' & "" maps both a missing row and a NULL parent key to an empty string, so either
                ' one ends the climb.
                Dim PADRE As String = Comando.ExecuteScalar & ""
                If PADRE <> "" Then
                    ' The recursive call returns only after every level above, and finally the
                    ' job-order row, has been updated.
                    If Not AggiornaCostiDeiPadri_CYVINOR(DBdata, DBdataTran, PADRE) Then
                        Throw New Exception("impossibile risalire i padri")
                    End If
                Else
                    'siamo arrivati al padre in testa alla commessa e quindi aggiorniamo la riga commessa
                    StringaSelect = "SELECT CHIAVERIGACOMMESSA FROM dt_commes_detail WHERE CHIAVE=?"
                    Comando = New Odbc.OdbcCommand(StringaSelect, DBdata, DBdataTran)
                    Comando.Parameters.AddWithValue("CHIAVE", ChiavePadre & "")
                    Dim CHIAVERIGACOMMESSA As String = Comando.ExecuteScalar & ""
                    If Not AggiornaCostiRigheCommessa_CYVINOR(DBdata, DBdataTran, CHIAVERIGACOMMESSA) Then
                        Throw New Exception("impossibile aggiornare la riga commessa")
                    End If
                End If
            End If
            Return True

        Catch ex As Exception
            ' Exceptions never reach the caller. They are logged with the current user and turned
            ' into False, which callers must check.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sums the top-level detail rows of one job-order row into that row, then writes the sum of
    ''' all its job order's rows onto the job order. It uses the caller's transaction and neither commits nor rolls
    ''' back.
    ''' </summary>
    Public Function AggiornaCostiRigheCommessa_CYVINOR(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRigaCommessa As String) As Boolean
        Try
            ' Only top-level detail rows are summed, because their derived columns already include
            ' everything below them. A NULL CHIAVEPADRE does not match ='', so such rows are left
            ' out.
            Dim StringaSelect As String = "SELECT * FROM dt_commes_detail WHERE CHIAVERIGACOMMESSA=? AND CHIAVEPADRE=''"
            Dim Comando As New Odbc.OdbcCommand(StringaSelect, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("CHIAVERIGACOMMESSA", ChiaveRigaCommessa & "")
            Dim DataAdapterRighe As New Odbc.OdbcDataAdapter(Comando)
            Dim DataTableRighe As New DataTable
            'effettuo le query
            DataAdapterRighe.Fill(DataTableRighe)
            ' Same own-plus-derived accumulation as in AggiornaCostiDeiPadri_CYVINOR, applied to
            ' the top rows instead of a row's children.
            Dim CostoDerivatoAcquisti As Decimal = 0
            Dim CostoDerivatoContoLavoro As Decimal = 0
            Dim CostoDerivatoProduzione As Decimal = 0
            Dim CostoDerivatoMateriale As Decimal = 0
            Dim CostoDerivatoTotale As Decimal = 0

            Dim CostoDerivatoAcquistiDaConf As Decimal = 0
            Dim CostoDerivatoContoLavoroDaConf As Decimal = 0
            Dim CostoDerivatoTotaleDaConf As Decimal = 0

            'costo prodotto
            Dim Righe As IEnumerator(Of DataRow) = DataTableRighe.Rows.GetEnumerator
            While Righe.MoveNext
                CostoDerivatoAcquisti += Righe.Current.Item("COSTOACQUISTI")
                CostoDerivatoContoLavoro += Righe.Current.Item("COSTOCONTOLAVORO")
                CostoDerivatoProduzione += Righe.Current.Item("COSTOPRODUZIONE")
                CostoDerivatoMateriale += Righe.Current.Item("COSTOMATERIALE")
                CostoDerivatoTotale += Righe.Current.Item("TOTALECOSTOPROPRIO")

                CostoDerivatoAcquisti += Righe.Current.Item("COSTODERIVATOACQUISTI")
                CostoDerivatoContoLavoro += Righe.Current.Item("COSTODERIVATOCONTOLAVORO")
                CostoDerivatoProduzione += Righe.Current.Item("COSTODERIVATOPRODUZIONE")
                CostoDerivatoMateriale += Righe.Current.Item("COSTODERIVATOMATERIALE")
                CostoDerivatoTotale += Righe.Current.Item("TOTALECOSTODERIVATO")

                'solo derivato da conf
                CostoDerivatoAcquistiDaConf += Righe.Current.Item("COSTOACQUISTIDACONF")
                CostoDerivatoContoLavoroDaConf += Righe.Current.Item("COSTOCONTOLAVORODACONF")
                CostoDerivatoTotaleDaConf += Righe.Current.Item("TOTALECOSTOPROPRIODACONF")

                CostoDerivatoAcquistiDaConf += Righe.Current.Item("COSTODERIVATOACQUISTIDACONF")
                CostoDerivatoContoLavoroDaConf += Righe.Current.Item("COSTODERIVATOCONTOLAVORODACONF")
                CostoDerivatoTotaleDaConf += Righe.Current.Item("TOTALECOSTODERIVATODACONF")
            End While

            'aggiorno il costo per il derivato della riga commessa
            StringaSelect = "UPDATE dt_commes_rows SET "
            StringaSelect &= " COSTODERIVATOACQUISTI = " & CostoDerivatoAcquisti.ToString.Replace(",", ".") & ","
            StringaSelect &= " COSTODERIVATOCONTOLAVORO = " & CostoDerivatoContoLavoro.ToString.Replace(",", ".") & ","
            StringaSelect &= " COSTODERIVATOPRODUZIONE = " & CostoDerivatoProduzione.ToString.Replace(",", ".") & ","
            StringaSelect &= " COSTODERIVATOMATERIALE = " & CostoDerivatoMateriale.ToString.Replace(",", ".") & ","
            StringaSelect &= " TOTALECOSTODERIVATO = " & CostoDerivatoTotale.ToString.Replace(",", ".") & ","

            StringaSelect &= " COSTODERIVATOACQUISTIDACONF = " & CostoDerivatoAcquistiDaConf.ToString.Replace(",", ".") & ","
            StringaSelect &= " COSTODERIVATOCONTOLAVORODACONF = " & CostoDerivatoContoLavoroDaConf.ToString.Replace(",", ".") & ","
            StringaSelect &= " TOTALECOSTODERIVATODACONF = " & CostoDerivatoTotaleDaConf.ToString.Replace(",", ".")
            StringaSelect &= " WHERE CHIAVE=?"
            Comando = New Odbc.OdbcCommand(StringaSelect, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("CHIAVE", ChiaveRigaCommessa & "")
            ' If no dt_commes_rows row has this key, the update affects nothing and the method
            ' returns False before the job order is touched.
            If Comando.ExecuteNonQuery <= 0 Then
                Throw New Exception("impossibile aggiornare il costo riga commessa")
            End If
            'aggiorno il costo per il derivato della commessa
            StringaSelect = "SELECT CODICECOMMESSA FROM dt_commes_rows WHERE CHIAVE=?"
            Comando = New Odbc.OdbcCommand(StringaSelect, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("CHIAVE", ChiaveRigaCommessa & "")
            Dim CodiceCommessa As String = Comando.ExecuteScalar & ""

            If CodiceCommessa <> "" Then
                ' Re-reads every row of the job order, including the one just updated, so the row
                ' update above must come first within the same transaction.
                StringaSelect = "SELECT * FROM dt_commes_rows WHERE CODICECOMMESSA=?"
                Comando = New Odbc.OdbcCommand(StringaSelect, DBdata, DBdataTran)
                Comando.Parameters.AddWithValue("CODICECOMMESSA", CodiceCommessa)
                DataAdapterRighe = New Odbc.OdbcDataAdapter(Comando)
                DataTableRighe = New DataTable
                DataAdapterRighe.Fill(DataTableRighe)
                ' The accumulators are reused and must be reset; otherwise the job-order totals
                ' would start from this row's sums and count them twice.
                CostoDerivatoAcquisti = 0
                CostoDerivatoContoLavoro = 0
                CostoDerivatoProduzione = 0
                CostoDerivatoMateriale = 0
                CostoDerivatoTotale = 0
                CostoDerivatoAcquistiDaConf = 0
                CostoDerivatoContoLavoroDaConf = 0
                CostoDerivatoTotaleDaConf = 0
                Righe = DataTableRighe.Rows.GetEnumerator
                While Righe.MoveNext
                    ' At this level only each row's derived columns are added, not its own-cost
                    ' columns. Example: rows with TOTALECOSTODERIVATO 17 and 8 give the job order
                    ' TOTALECOSTODERIVATO 25.
                    CostoDerivatoAcquisti += Righe.Current.Item("COSTODERIVATOACQUISTI")
                    CostoDerivatoContoLavoro += Righe.Current.Item("COSTODERIVATOCONTOLAVORO")
                    CostoDerivatoProduzione += Righe.Current.Item("COSTODERIVATOPRODUZIONE")
                    CostoDerivatoMateriale += Righe.Current.Item("COSTODERIVATOMATERIALE")
                    CostoDerivatoTotale += Righe.Current.Item("TOTALECOSTODERIVATO")
                    CostoDerivatoAcquistiDaConf += Righe.Current.Item("COSTODERIVATOACQUISTIDACONF")
                    CostoDerivatoContoLavoroDaConf += Righe.Current.Item("COSTODERIVATOCONTOLAVORODACONF")
                    CostoDerivatoTotaleDaConf += Righe.Current.Item("TOTALECOSTODERIVATODACONF")
                End While

                StringaSelect = "UPDATE dt_commes SET "
                StringaSelect &= " COSTODERIVATOACQUISTI = " & CostoDerivatoAcquisti.ToString.Replace(",", ".") & ","
                StringaSelect &= " COSTODERIVATOCONTOLAVORO = " & CostoDerivatoContoLavoro.ToString.Replace(",", ".") & ","
                StringaSelect &= " COSTODERIVATOPRODUZIONE = " & CostoDerivatoProduzione.ToString.Replace(",", ".") & ","
                StringaSelect &= " COSTODERIVATOMATERIALE = " & CostoDerivatoMateriale.ToString.Replace(",", ".") & ","
                StringaSelect &= " TOTALECOSTODERIVATO = " & CostoDerivatoTotale.ToString.Replace(",", ".") & ","

                StringaSelect &= " COSTODERIVATOACQUISTIDACONF = " & CostoDerivatoAcquistiDaConf.ToString.Replace(",", ".") & ","
                StringaSelect &= " COSTODERIVATOCONTOLAVORODACONF = " & CostoDerivatoContoLavoroDaConf.ToString.Replace(",", ".") & ","
                StringaSelect &= " TOTALECOSTODERIVATODACONF = " & CostoDerivatoTotaleDaConf.ToString.Replace(",", ".")
                ' dt_commes is matched on CODICE against the rows' CODICECOMMESSA.
                StringaSelect &= " WHERE CODICE=?"
                Comando = New Odbc.OdbcCommand(StringaSelect, DBdata, DBdataTran)
                Comando.Parameters.AddWithValue("CODICE", CodiceCommessa)
                If Comando.ExecuteNonQuery <= 0 Then
                    Throw New Exception("impossibile aggiornare il costo commessa")
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection from Login.DBAziendaString with a single transaction and runs the
    ''' transactional overload. It commits only if that overload returns True; otherwise the throw
    ''' below rolls back all three deletions together.
    ''' </summary>
    Public Function SbloccaRidistribuzioneCostiMagazzino(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBDataTRAN As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBDataTRAN = DBdata.BeginTransaction
            If Not SbloccaRidistribuzioneCostiMagazzino(DBdata, DBDataTRAN, SbloccaInteroLogin, SessionID) Then
                Throw New Exception("er_SbloccaRidistribuzioneCostiMagazzino")
            End If
            DBDataTRAN.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' The transaction is Nothing if the connection failed to open or BeginTransaction
            ' failed, so there is nothing to roll back in that case.
            If DBDataTRAN IsNot Nothing Then
                DBDataTRAN.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on every path where it is still open, including after a
            ' rollback.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Deletes rows from the three cyvinor_tm work tables by USERINUSE inside the caller's
    ''' transaction. With SbloccaInteroLogin True, it matches every USERINUSE value that starts with
    ''' Login.IDLogin; otherwise it matches one session value exactly. Deleting zero rows is not an
    ''' error, because the affected-row counts are ignored.
    ''' </summary>
    Public Function SbloccaRidistribuzioneCostiMagazzino(ByRef DBdata As Odbc.OdbcConnection, ByRef DBDataTRAN As Odbc.OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim ListaCodiciMagazzino As New Collections.Specialized.StringCollection
            Dim FiltroUtente As String
            Dim StringaSelect As String = "DELETE FROM cyvinor_tm_ridcost WHERE "
            If SbloccaInteroLogin Then
                StringaSelect &= "USERINUSE LIKE ?"
                FiltroUtente = Login.IDLogin & "%"
            Else
                ' The literal default "SessionID" is a marker that means the current
                ' Login.SessionID. Any other value is used as the session to match.
                If SessionID = "SessionID" Then
                    StringaSelect &= "USERINUSE=?"
                    FiltroUtente = Login.SessionID & ""
                Else
                    StringaSelect &= "USERINUSE=?"
                    FiltroUtente = SessionID & ""
                End If
            End If
            Dim Comando As New Odbc.OdbcCommand(StringaSelect, DBdata, DBDataTRAN)
            Comando.Parameters.AddWithValue("USERINUSE", FiltroUtente)
            Comando.ExecuteNonQuery()

            ' The same filter is rebuilt for each table, so all three deletions use the same
            ' pattern and value.
            StringaSelect = "DELETE FROM cyvinor_tm_ridcocodspe WHERE "
            If SbloccaInteroLogin Then
                StringaSelect &= "USERINUSE LIKE ?"
                FiltroUtente = Login.IDLogin & "%"
            Else
                If SessionID = "SessionID" Then
                    StringaSelect &= "USERINUSE=?"
                    FiltroUtente = Login.SessionID & ""
                Else
                    StringaSelect &= "USERINUSE=?"
                    FiltroUtente = SessionID & ""
                End If
            End If
            Comando = New Odbc.OdbcCommand(StringaSelect, DBdata, DBDataTRAN)
            Comando.Parameters.AddWithValue("USERINUSE", FiltroUtente)
            Comando.ExecuteNonQuery()

            StringaSelect = "DELETE FROM cyvinor_tm_ridcocdspde WHERE "
            If SbloccaInteroLogin Then
                StringaSelect &= "USERINUSE LIKE ?"
                FiltroUtente = Login.IDLogin & "%"
            Else
                If SessionID = "SessionID" Then
                    StringaSelect &= "USERINUSE=?"
                    FiltroUtente = Login.SessionID & ""
                Else
                    StringaSelect &= "USERINUSE=?"
                    FiltroUtente = SessionID & ""
                End If
            End If
            Comando = New Odbc.OdbcCommand(StringaSelect, DBdata, DBDataTRAN)
            Comando.Parameters.AddWithValue("USERINUSE", FiltroUtente)
            Comando.ExecuteNonQuery()

            Return True
        Catch ex As Exception
            ' As in the other methods, a failure is logged and returned as False. The
            ' parameterless overload turns that into a rollback.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region


End Class
