' Imports one article from a SQL Server view by mapping the view's columns onto the positional
' overload of JALNENEX_ImportProdotto. The constructor sets the login and a TelnoVan utility, used
' for error logging, which all parts of FunzioniMigrazioniDati share.
Imports System.Data.Odbc

Partial Public Class FunzioniMigrazioniDati
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub
    ''' <summary>Reads article CodArticolo from the source view V_WELDAREL_Articoli and imports it through the full overload.
    ''' Source Famiglia/SottoFamiglia are the class and family here, as in the full overload. False after logging on any error.</summary>
    Public Function JALNENEX_ImportProdotto(ByRef DBSqlServer As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, ChiaveTask As Integer, CodiceTask As String, CodArticolo As String) As Boolean
        Try
            ' The article code is passed as a parameter, a Nothing code is searched as "", and
            ' only the first returned row is used.
            Dim DA As New OdbcDataAdapter("SELECT * FROM V_WELDAREL_Articoli WHERE CodiceArticolo = ?", DBSqlServer)
            DA.SelectCommand.Parameters.AddWithValue("@CodiceArticolo", If(CodArticolo, ""))
            Dim DT As New DataTable
            DA.Fill(DT)
            If DT.Rows.Count = 0 Then Throw New Exception("er_V_WELDAREL_Articoli_" & CodArticolo)
            Dim R As DataRow = DT.Rows(0)
            ' Column reader: a column missing from the view gives "" instead of an error, values
            ' are trimmed, and DBNull becomes "".
            Dim V = Function(C As String) If(DT.Columns.Contains(C), (R(C) & "").Trim, "")
            ' The trimmed code is passed twice, once in the code position and again right after
            ' StatoArticolo.
            Return JALNENEX_ImportProdotto(DBSqlServer, DBData, DBDataTran, DBDataRead, ChiaveTask, CodiceTask, If(CodArticolo, "").Trim, V("DescrizioneArticolo"),
                                           V("CodiceFamiglia"), V("CodiceMarca"), V("CodiceSottoFamiglia"), V("CodiceGruppo"), V("CodiceSottoGruppo"), V("UM"),
                                           V("DataDismissione"), V("CodiceFornitore"), V("StatoArticolo"), If(CodArticolo, "").Trim,
                                           V("Famiglia"), V("SottoFamiglia"), V("Marca"), V("Gruppo"), V("SottoGruppo"))
        Catch ex As Exception
            ' Any failure, including an article that is not in the view, is logged with the user
            ' and reported as False.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
End Class
