' Reads intercompany company data: one function lists the company codes tied to a warehouse using
' the caller's connection and transaction, and the other reads a company's description,
' intercompany flag and decrypted database string from the system database.
Partial Public Class FunzioniAnagrafiche
    Public Structure Identificativi
        Public IdentificativoAzienda As String
    End Structure
    Public Structure Azienda
        Public Codice As String
        Public Denominazione As String
        Public AziendaIntercompany As Boolean
        Public DBAziendaString As String
    End Structure

    ''' <summary>Companies (an_aziende codes) linked to the warehouse: its an_magazzini rows whose associated element is of type AZIENDA.</summary>
    Public Function RecuperaIdentificativiMagazziniIntercompany(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Magazzino As String) As List(Of Identificativi)
        Dim L As New List(Of Identificativi)
        ' DISTINCT and the non-empty condition make each linked code appear once and skip blank
        ' links.
        Dim Cmd As New OdbcCommand("SELECT DISTINCT CODICEELEMENTOASSOCIATO FROM an_magazzini WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & " AND CODICE=? AND TIPOELEMENTOASSOCIATO='AZIENDA' AND CODICEELEMENTOASSOCIATO<>''", DBdata, DBdataTran)
        ' A Nothing warehouse is sent as an empty string, not a null parameter.
        Cmd.Parameters.AddWithValue("?", If(Magazzino, ""))
        Using R As OdbcDataReader = Cmd.ExecuteReader()
            While R.Read
                ' Appending "" turns a DBNull into an empty string.
                L.Add(New Identificativi With {.IdentificativoAzienda = R(0) & ""})
            End While
        End Using
        Return L
    End Function

    ''' <summary>Any company of the system database (an_aziende, Login.DBString) by code; empty Denominazione when not found.</summary>
    Public Function RecuperaInformazioniAziendaQualsiasi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As Azienda
        Dim A As New Azienda With {.Codice = If(Codice, "")}
        ' Opens its own connection, so DBdata and DBdataTran go unused and the read is outside the
        ' caller's transaction.
        Using Cnn As New OdbcConnection(Login.DBString)
            Cnn.Open()
            Dim Cmd As New OdbcCommand("SELECT DESCRIZIONE,INTERCOMPANY,DB FROM an_aziende WHERE CODICE=?", Cnn)
            Cmd.Parameters.AddWithValue("?", A.Codice)
            Using R As OdbcDataReader = Cmd.ExecuteReader()
                If R.Read Then
                    A.Denominazione = R("DESCRIZIONE") & ""
                    ' Val makes "1" True, while "0", empty or non-numeric text gives False.
                    A.AziendaIntercompany = Val(R("INTERCOMPANY") & "") <> 0
                    A.DBAziendaString = Utility.DecryptData(R("DB") & "")
                End If
            End Using
        End Using
        ' With no matching row only Codice is set; the other fields keep their defaults, Nothing
        ' and False.
        Return A
    End Function
End Class
