Partial Public Class FunzioniTicket

    ''' <summary>
    ''' Copies on SharePoint the folders of copied tickets: each common source folder goes to its
    ''' destination, then its subfolders are renamed (SottoCartelle: path in the copy, new name) and
    ''' the folders of tickets not copied are removed from the copy (CartelleSorgenti). Runs in the
    ''' background after CopiaTicket: errors are only logged.
    ''' </summary>
    Private Sub RicollegaCartelleTicket(TicketRicollegati As Dictionary(Of String, Integer), CartelleComuni As Dictionary(Of String, String),
                                        SottoCartelle As Dictionary(Of String, Dictionary(Of String, String)), CartelleSorgenti As Dictionary(Of String, List(Of String)))
        If Not FunzioniMicrosoft.MSConfigured Then Exit Sub
        For Each Cartella As KeyValuePair(Of String, String) In CartelleComuni
            Try
                Dim Origine As New FunzioniMicrosoft.DocumentPath(Cartella.Key), Destinazione As New FunzioniMicrosoft.DocumentPath(Cartella.Value)
                Dim Parti As String() = Destinazione.Path.Split("/"c)
                Dim Rinomina As Dictionary(Of String, String) = Nothing, Elimina As List(Of String) = Nothing
                If Not SottoCartelle.TryGetValue(Cartella.Key, Rinomina) Then Rinomina = New Dictionary(Of String, String)
                If Not CartelleSorgenti.TryGetValue(Cartella.Key, Elimina) Then Elimina = New List(Of String)
                FunzioniMicrosoft.MSHelper.CopyFolderAndWait(FunzioniMicrosoft.MSHelper.GetDriveIdFromSite(Origine.SiteName, Origine.DriveName), Origine.Path,
                                                             FunzioniMicrosoft.MSHelper.GetDriveIdFromSite(Destinazione.SiteName, Destinazione.DriveName),
                                                             String.Join("/", Parti.Take(Parti.Length - 1)), Parti.Last, Rinomina, Elimina)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
            End Try
        Next
    End Sub

End Class
