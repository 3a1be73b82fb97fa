' Holds two warehouse-movement routines. One rewrites a single dt_maga_mov row on a connection and
' transaction the caller supplies. The other opens its own connection and transaction, hands them
' to the EliminaMovimentoMagazzino overload that takes them, and commits or rolls back depending
' on the result.
Imports TelnoVan

Partial Public Class FunzioniMagazzino

#Region "Dichiarazioni"
#End Region


#Region "MODIFICA RIGA ORDINE DI VENDITA"

    ''' <summary>
    ''' Leaves commit and rollback to the caller; any failure is logged and reported as False.
    ''' </summary>
    Private Function ModificaMovimentoMagazzino_Dati(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveMovimento As Integer, _
                                                     ByVal Quantita As Double, ByVal Prezzo As Double, ByVal Data As Integer, ByVal TipoElemento As String, _
                                                     ByVal CodElemento As String, ByVal ChiaveLotto As Integer, ByVal Magazzino As String) As Boolean
        Try
            Dim SQLStr As String

            SQLStr = "UPDATE dt_maga_mov"
            SQLStr = SQLStr & " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLStr = SQLStr & " PWUTENTE=?,"
            SQLStr = SQLStr & " PWPROGRAMMA=?,"
            ' Rounding to 6 decimals and swapping comma for dot keeps the literal culture-neutral,
            ' e.g. 1,5 is written as 1.5.
            SQLStr = SQLStr & " QUANTITA=" & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            SQLStr = SQLStr & " TIPOELEMENTO='" & Utility.ValidateString(TipoElemento & "", TelnoVan.TelnoVan.MatchType.Testo) & "',"
            SQLStr = SQLStr & " CODICEELEMENTO='" & Utility.ValidateString(CodElemento & "", TelnoVan.TelnoVan.MatchType.Testo) & "',"
            SQLStr = SQLStr & " CHIAVELOTTO=" & ChiaveLotto & ","
            ' DATA is set only when Data passes Utility.IsDate as text; otherwise the stored date
            ' is kept.
            If Utility.IsDate(CStr(Data)) = True Then SQLStr = SQLStr & " DATA=" & Data & ","
            SQLStr = SQLStr & " PREZZO=" & Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
            SQLStr = SQLStr & " MAGAZZINO=?"
            SQLStr = SQLStr & " WHERE CHIAVE=" & ChiaveMovimento

            ' ODBC binds ? placeholders by position, so parameters must be added in the order
            ' PWUTENTE, PWPROGRAMMA, MAGAZZINO.
            Dim SQLCom As Odbc.OdbcCommand = New Odbc.OdbcCommand(SQLStr, DBdata, DBdataTran)
            SQLCom.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            SQLCom.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            SQLCom.Parameters.AddWithValue("MAGAZZINO", Magazzino & "")
            ' Exactly one row must change; a missing key or several matches throws and yields
            ' False.
            If SQLCom.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaMovimentoMagazzino_Dati")

            ModificaMovimentoMagazzino_Dati = True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            ModificaMovimentoMagazzino_Dati = False
        End Try
    End Function

#End Region


#Region "ELIMINA MOVIMENTO MAGAZZINO"

    Public Function EliminaMovimentoMagazzino(ByVal ChiaveMovimento As Integer, ByVal EliminaRigaFisicamente As Boolean, _
                                              ByVal EliminaMovimentoOrigine As Boolean, ByVal MagazzinoOrdine As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString : DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' Throwing on False sends control to the Catch, so the transaction is rolled back.
            If EliminaMovimentoMagazzino(DBdata, DBdataTran, ChiaveMovimento, EliminaRigaFisicamente, EliminaMovimentoOrigine, MagazzinoOrdine) = False Then Throw New Exception("er_EliminaMovimentoMagazzino")

            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, so rollback runs
            ' only once a transaction exists.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on the error path; after a commit it is already closed.
            If DBdata.State <> System.Data.ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

#End Region


End Class
