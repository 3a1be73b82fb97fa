Imports System.Data.Odbc

Partial Public Class FunzioniTicket
    Public Enum enTipoNotificheAlert
        AlertTicket = FunzioniPegasoWeb.TipoNotifica.Prj_Alert
    End Enum

    Partial Public Structure ParametroAggiuntivoTicketSave
        ''' <summary>A copy bound to the field Campo of its custom list (type "c", the list as values).</summary>
        Public Function Clona(ByVal Campo As String) As ParametroAggiuntivoTicketSave
            Dim C As ParametroAggiuntivoTicketSave = Me
            C.Conf.Campo = Campo
            C.Conf.Tipo = "c"
            C.Conf.ListaValori = ValoreCustom
            Return C
        End Function
    End Structure

    ''' <summary>Marks read (LETTO, MOSTRATA) the unread notifications of the tickets KTicket for the users UtentiInclusi
    ''' (all when Nothing) but UtentiEsclusi, up to the notification key KNotificaLimite when above 0. Errors are logged.</summary>
    Private Sub LeggiNotificheAsincrona(ByVal KTicket As List(Of Integer), ByVal UtentiInclusi As List(Of String), ByVal UtentiEsclusi As List(Of String), ByVal KNotificaLimite As Integer)
        Using DB As New OdbcConnection(Login.DBAziendaString)
            Try
                Dim Cmd As New OdbcCommand("", DB)
                Cmd.Parameters.AddWithValue("?", If(Login.Utente, ""))
                Dim Lista = Function(L As IEnumerable(Of String))
                                For Each V In L : Cmd.Parameters.AddWithValue("?", V) : Next
                                Return String.Join(",", L.Select(Function(V) "?"))
                            End Function
                Dim Sql As String = "UPDATE pw_notifiche SET PWDATA=CURRENT_TIMESTAMP,PWUTENTE=?,LETTO=1,MOSTRATA=1 WHERE (STATO IS NULL OR STATO='') AND LETTO=0" &
                    " AND PROGRAMMAORIGINE='GestioneTicket' AND KORIGINE IN (" & Lista(KTicket.Select(Function(K) CStr(K))) & ")"
                If UtentiInclusi IsNot Nothing AndAlso UtentiInclusi.Count > 0 Then Sql &= " AND UTENTENOTIFICA IN (" & Lista(UtentiInclusi) & ")"
                If UtentiEsclusi IsNot Nothing AndAlso UtentiEsclusi.Count > 0 Then Sql &= " AND UTENTENOTIFICA NOT IN (" & Lista(UtentiEsclusi) & ")"
                If UsaDittaNuovo Then Sql &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=" & Lista({If(Login.Azienda, "")}) & ")"
                If KNotificaLimite > 0 Then Sql &= " AND CHIAVE<=" & Lista({CStr(KNotificaLimite)})
                Cmd.CommandText = Sql
                DB.Open()
                Cmd.ExecuteNonQuery()
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
            End Try
        End Using
    End Sub
End Class
