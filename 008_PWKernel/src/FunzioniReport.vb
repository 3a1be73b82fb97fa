' Provides report-side calculations. The function shown chooses a customer's billing mode for a
' report from the two customer codes, a BLCON flag and a consortium code, using up to two record
' counts read through TelnoVan. An instance must be built with a StrutturaLogin, which also
' creates the TelnoVan helper used for both the queries and error logging.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Public Class FunzioniReport
    Enum ModalitaFatturazione_Dordavio
        Nessuna
        NonAttivo
        AttivoDiretta
        AttivoCentralizzata
    End Enum

    Private Utility As TelnoVan.TelnoVan
    Private Login As StrutturaLogin
    Private ListaModuliAttivi As Dictionary(Of String, String)
    Public Sub New(ByVal LoginValue As StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    ''' <summary>
    ''' Decision order: different customer and billing codes give Nessuna, and a BLCON of M gives
    ''' NonAttivo. Any matching ftcnf00f row gives AttivoDiretta. Otherwise a blank consortium gives
    ''' AttivoDiretta, and a consortium with ftfin00f rows gives AttivoCentralizzata, else
    ''' AttivoDiretta. Example: equal codes, BLCON "x", first count 0 and consortium "C1" with count
    ''' 2 return AttivoCentralizzata.
    ''' </summary>
    Public Function Lorrenix_CalcolaFatturazioneDirettaCentralizzata(ByRef DBdata As OdbcConnection, ByVal CodiceCliente As String, ByVal CodiceClienteFatturazione As String, ByVal BLCON As String, ByVal CodiceConsorzio As String) As ModalitaFatturazione_Dordavio
        Try
            Dim ContrRec As Integer 'contatore di tipologhie 'record aziendali
            If CodiceCliente = CodiceClienteFatturazione Then
                ' Trim and ToUpper make " m " count as M. A BLCON of Nothing throws here and ends
                ' in the Catch.
                If BLCON.Trim.ToUpper() <> "M" Then
                    Dim paramCondFT As New Collections.Specialized.StringCollection
                    paramCondFT.Add("AAA01=''")
                    paramCondFT.Add("TIPAS='C'")
                    'leggo se ci sono all'interno del file ftcnf00f dei records aziendali per quel determinato drcl del cliente originale
                    ContrRec = CInt(Utility.GetCodeValue(DBdata, "ftcnf00f", CodiceCliente, "CLNFC", "COUNT(*)", False, paramCondFT, "", -1))
                    If ContrRec > 0 Then
                        Lorrenix_CalcolaFatturazioneDirettaCentralizzata = ModalitaFatturazione_Dordavio.AttivoDiretta
                    Else
                        ' A blank consortium skips the second query entirely. A CodiceConsorzio of
                        ' Nothing throws on Trim and is caught.
                        If CodiceConsorzio.Trim = "" Then
                            Lorrenix_CalcolaFatturazioneDirettaCentralizzata = ModalitaFatturazione_Dordavio.AttivoDiretta
                        Else
                            ' A new collection is built so that the TIPAS='C' condition used for
                            ' ftcnf00f is not applied to ftfin00f.
                            paramCondFT = New Collections.Specialized.StringCollection
                            paramCondFT.Add("AAA01=''")
                            ContrRec = CInt(Utility.GetCodeValue(DBdata, "ftfin00f", CodiceConsorzio, "CATEG", "COUNT(*)", False, paramCondFT, "", -1))
                            If ContrRec > 0 Then
                                'se trovo almeno un record aziendale significa che la struttural centralizzata dovrà essere attivata il master è attivata 
                                Lorrenix_CalcolaFatturazioneDirettaCentralizzata = ModalitaFatturazione_Dordavio.AttivoCentralizzata
                            Else
                                Lorrenix_CalcolaFatturazioneDirettaCentralizzata = ModalitaFatturazione_Dordavio.AttivoDiretta
                            End If

                        End If
                    End If
                Else
                    Lorrenix_CalcolaFatturazioneDirettaCentralizzata = ModalitaFatturazione_Dordavio.NonAttivo
                End If
            Else
                'se è un filiale non compare nel report 
                Lorrenix_CalcolaFatturazioneDirettaCentralizzata = ModalitaFatturazione_Dordavio.Nessuna
            End If
        Catch ex As Exception
            'in caso di eccezzone ritorna una mancata stampa dei records
            Utility.LogRecord(ex, Login.Utente)
            ' Any failure, including a count that CInt cannot convert, is logged with the user and
            ' returns Nessuna, the same result as differing customer codes.
            Lorrenix_CalcolaFatturazioneDirettaCentralizzata = ModalitaFatturazione_Dordavio.Nessuna
        End Try
    End Function
End Class
