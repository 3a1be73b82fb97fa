' Writes one movement row into dt_transitostatistiche for a shipping customer and a product,
' tagged as order, order by due date or DDT. The connection-string overload opens its own
' transaction and commits only when the transactional overload returns True. The transactional
' overload first resolves the billing customer from an_enti and the unit of measure from an_prod,
' then computes the next key and inserts the row. Errors are logged and returned as False.
Imports System.Data.Odbc

Public Class FunzioniGestioneStatistiche

    ''' <summary>
    ''' Mapped to the TIPOVALORE codes 'O', 'OS' and 'B' when the row is written.
    ''' </summary>
    Public Enum TipoRiga
        Ordine = 0
        OrdinePerScadenza = 1
        DDT = 2
    End Enum

    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan

    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    ''' <summary>
    ''' Commits when the inner call returns True and rolls back when it returns False. Exceptions
    ''' here are logged under the fixed name "PWNET" rather than the login user.
    ''' </summary>
    Public Function AggiornamentoStatistiche(ByVal DBConnString As String, ByVal TipoRiga As TipoRiga, ByVal ClienteSpedizione As String, ByVal Prodotto As String, ByVal Data As Integer, ByVal Valore As Decimal, ByVal Quantita As Decimal) As Boolean
        Dim DBdatacn As New Odbc.OdbcConnection
        Dim DBdataTrn As Odbc.OdbcTransaction = Nothing
        Dim MyRet As Boolean
        Try
            DBdatacn.ConnectionString = DBConnString
            DBdatacn.Open()
            DBdataTrn = DBdatacn.BeginTransaction
            MyRet = AggiornamentoStatistiche(DBdatacn, DBdataTrn, TipoRiga, ClienteSpedizione, Prodotto, Data, Valore, Quantita)
            If MyRet Then
                DBdataTrn.Commit()
            Else
                DBdataTrn.Rollback()
            End If
            DBdatacn.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If DBdataTrn IsNot Nothing Then DBdataTrn.Rollback()
            Return False
        Finally
            If DBdatacn.State <> ConnectionState.Closed Then DBdatacn.Close()
        End Try
        Return MyRet
    End Function

    Public Function AggiornamentoStatistiche(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal TipoRiga As TipoRiga, ByVal ClienteSpedizione As String, ByVal Prodotto As String, ByVal Data As Integer, ByVal Valore As Decimal, ByVal Quantita As Decimal) As Boolean
        Try
            Dim sTmp As String
            Dim DbCom As OdbcCommand
            Dim Fatturazione As String
            Dim Um As String
            ' Both lookups must return a non-empty value. A code with no row whose STATO is empty
            ' yields "" and throws before anything is inserted.
            sTmp = "select elemento from an_enti where codice=? and stato=''"
            DbCom = New OdbcCommand(sTmp, DBdata, DBdataTran)
            DbCom.Parameters.AddWithValue("@codice", ClienteSpedizione & "")
            Fatturazione = DbCom.ExecuteScalar & ""
            sTmp = "SELECT UM FROM an_prod where codice=? and stato=''"
            DbCom.CommandText = sTmp
            DbCom.Parameters.Clear()
            DbCom.Parameters.AddWithValue("@codice", Prodotto & "")
            Um = DbCom.ExecuteScalar & ""
            If Fatturazione = "" Then
                Throw New Exception("impossibile recuperare il cliente di fatturazione")
            End If
            If Um = "" Then
                Throw New Exception("impossibile recuperare l'unita di misura")
            End If
            Dim Chiave As Integer
            ' The next key is the highest existing one plus one, read with FOR UPDATE inside the
            ' transaction. An empty table returns DBNull and gives 1, while a maximum of 99 gives
            ' 100.
            sTmp = "SELECT MAX(CHIAVE) FROM  dt_transitostatistiche FOR UPDATE"
            DbCom = New OdbcCommand(sTmp, DBdata, DBdataTran)
            Dim MyResults As Object
            MyResults = DbCom.ExecuteScalar()
            Chiave = 1
            If MyResults IsNot DBNull.Value Then
                Chiave = Integer.Parse(CStr(MyResults)) + 1
            End If
            sTmp = "INSERT INTO dt_transitostatistiche("
            sTmp &= "CHIAVE,STATO,DITTA,INUSE,USERINUSE,PRGINUSE,PWPROGRAMMA,PWUTENTE,"
            sTmp &= "TIPOVALORE,CLIENTESPEDIZIONE,CLIENTEFATTURAZIONE,PRODOTTO,DATATRANSITO,VALORE,QUANTITA,UM) VALUES "
            ' ODBC placeholders are positional, so the parameters below must be added in the exact
            ' order of the ? marks. That order is company, program, user (only when its ? was
            ' emitted), shipping customer, billing customer, product and UM.
            sTmp &= "(" & CStr(Chiave) & ",'',?,0,'','',"
            sTmp &= "?,"
            If (Login.Utente & "") <> "" Then
                sTmp &= "?,"
            Else
                sTmp &= "'',"
            End If
            Select Case TipoRiga
                Case FunzioniGestioneStatistiche.TipoRiga.Ordine
                    sTmp &= "'O',"
                Case FunzioniGestioneStatistiche.TipoRiga.OrdinePerScadenza
                    sTmp &= "'OS',"
                Case FunzioniGestioneStatistiche.TipoRiga.DDT
                    sTmp &= "'B',"
            End Select
            sTmp &= "?,"
            sTmp &= "?,"
            sTmp &= "?,"
            sTmp &= "'" & CStr(Data) & "',"
            ' The decimal separator is forced to a dot for cultures that use a comma, so 12,5
            ' becomes 12.5. Data is written as a quoted literal.
            sTmp &= Valore.ToString.Replace(",", ".") & ","
            sTmp &= Quantita.ToString.Replace(",", ".") & ","
            sTmp &= "?)"
            DbCom = New OdbcCommand(sTmp, DBdata, DBdataTran)
            DbCom.Parameters.AddWithValue("@ditta", Login.Azienda & "")
            DbCom.Parameters.AddWithValue("@pwprogramma", Login.ApplicazioneDelTab & "")
            If (Login.Utente & "") <> "" Then
                DbCom.Parameters.AddWithValue("@pwutente", Login.Utente)
            End If
            DbCom.Parameters.AddWithValue("@clientespedizione", ClienteSpedizione & "")
            DbCom.Parameters.AddWithValue("@clientefatturazione", Fatturazione)
            DbCom.Parameters.AddWithValue("@prodotto", Prodotto & "")
            DbCom.Parameters.AddWithValue("@um", Um)
            If DbCom.ExecuteNonQuery > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ' Any error yields False and is logged under the login user, and the standalone
            ' overload then rolls back.
            AggiornamentoStatistiche = False
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Function

End Class
