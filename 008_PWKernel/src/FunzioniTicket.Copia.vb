' Copies a ticket into a new one and returns the new key, or -1 on any failure. The three
' overloads chain: the first opens a connection and transaction that become the data side, the
' second opens another connection on the same string for the system side, and the third does the
' work inside both transactions. The third relies on a further overload to fill the copy maps,
' then re-creates dependency links between the copied tickets. When Microsoft document
' configuration for ticket management exists, it also works out which source folders map onto the
' copies and hands the relinking to a background task. Each outer overload commits only when the
' inner call returns a positive key, and rolls back otherwise.
Imports TelnoVan
Imports TelnoVan.Extensions

Partial Public Class FunzioniTicket

    ''' <summary>
    ''' Entry point for callers with no open connection; its single connection and transaction are
    ''' passed down as the data side.
    ''' </summary>
    Public Function CopiaTicket(ByVal Chiave As Integer, ByVal ChiaveTicketPadreCopia As Integer, ByVal SpostamentoGG As Integer,
                                         ByVal CopiaAllegati As Boolean, ByVal CopiaAllegatiFigli As Boolean,
                                         ByVal MantieniUtenteAssegnato As Boolean, ByVal UtenteAssegnaCopiati As FunzioniPegasoWeb.StrutturaUtente,
                                         ByVal GruppoAssegnaCopiati As FunzioniPegasoWeb.StrutturaGruppo,
                                         ByVal CreaNuovaVersione As Boolean, ByVal ValueRicorsivo As Ricorsivo,
                                         ByVal InsInAllestimento As Boolean, Optional ByVal UsaNuovaDescrizione As Boolean = False,
                                         Optional ByVal NuovaDescrizione As String = "", Optional ByVal NoteVersione As String = "",
                                         Optional ByVal CopiaAttivita As Boolean = True, Optional ByVal MantieniCoinvolti As Boolean = True, Optional ByVal ListaUtentiCoinvolti As String = "") As Integer
        Dim DBSys As New Odbc.OdbcConnection(Login.DBAziendaString)
        Dim DBSysTran As Odbc.OdbcTransaction = Nothing
        Dim ChiaveNuovoTicket As Integer
        Try
            DBSys.Open()
            DBSysTran = DBSys.BeginTransaction()
            ' DBSys fills the DBdata and DBdataTran parameters of the second overload, which then
            ' opens its own system connection, so two transactions on the same connection string
            ' are open during the copy.
            ChiaveNuovoTicket = CopiaTicket(DBSys, DBSysTran, Chiave, ChiaveTicketPadreCopia, SpostamentoGG, CopiaAllegati, CopiaAllegatiFigli,
                                            MantieniUtenteAssegnato, UtenteAssegnaCopiati, GruppoAssegnaCopiati, CreaNuovaVersione, ValueRicorsivo,
                                            InsInAllestimento, UsaNuovaDescrizione, NuovaDescrizione, NoteVersione, CopiaAttivita, MantieniCoinvolti, ListaUtentiCoinvolti)
            ' The inner overloads log and return -1 instead of throwing, so a non-positive key is
            ' turned into an exception here to reach the rollback.
            If ChiaveNuovoTicket <= 0 Then Throw New Exception("er_CopiaTicket_" & Chiave)
            DBSysTran.Commit()
            DBSys.Close()
            Return ChiaveNuovoTicket
        Catch ex As Exception
            ' DBSysTran is still Nothing only when Open or BeginTransaction failed, leaving
            ' nothing to roll back.
            If DBSysTran IsNot Nothing Then DBSysTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ' Errors are logged and not rethrown; -1 is the only failure signal to the caller.
            Return -1
        Finally
            '-- Chiudo eventuali connessioni rimaste aperte
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function
    ''' <summary>
    ''' For callers that already hold a data connection and transaction: only the system transaction
    ''' opened here is committed or rolled back, while DBdataTran is left for the caller to finish,
    ''' also after a -1 return.
    ''' </summary>
    Public Function CopiaTicket(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal ChiaveTicketPadreCopia As Integer, ByVal SpostamentoGG As Integer,
                                         ByVal CopiaAllegati As Boolean, ByVal CopiaAllegatiFigli As Boolean,
                                         ByVal MantieniUtenteAssegnato As Boolean, ByVal UtenteAssegnaCopiati As FunzioniPegasoWeb.StrutturaUtente,
                                         ByVal GruppoAssegnaCopiati As FunzioniPegasoWeb.StrutturaGruppo,
                                         ByVal CreaNuovaVersione As Boolean, ByVal ValueRicorsivo As Ricorsivo,
                                         ByVal InsInAllestimento As Boolean, Optional ByVal UsaNuovaDescrizione As Boolean = False,
                                         Optional ByVal NuovaDescrizione As String = "", Optional ByVal NoteVersione As String = "",
                                         Optional ByVal CopiaAttivita As Boolean = True, Optional ByVal MantieniCoinvolti As Boolean = True, Optional ByVal ListaUtentiCoinvolti As String = "") As Integer
        Dim DBSys As New Odbc.OdbcConnection(Login.DBAziendaString)
        Dim DBSysTran As Odbc.OdbcTransaction = Nothing
        Dim ChiaveNuovoTicket As Integer
        Try
            DBSys.Open()
            DBSysTran = DBSys.BeginTransaction()
            ChiaveNuovoTicket = CopiaTicket(DBSys, DBSysTran, DBdata, DBdataTran, Chiave, ChiaveTicketPadreCopia, SpostamentoGG, CopiaAllegati, CopiaAllegatiFigli,
                                            MantieniUtenteAssegnato, UtenteAssegnaCopiati, GruppoAssegnaCopiati, CreaNuovaVersione, ValueRicorsivo,
                                            InsInAllestimento, UsaNuovaDescrizione, NuovaDescrizione, NoteVersione, CopiaAttivita, MantieniCoinvolti, ListaUtentiCoinvolti)
            If ChiaveNuovoTicket <= 0 Then Throw New Exception("er_CopiaTicket_" & Chiave)
            DBSysTran.Commit()
            DBSys.Close()
            Return ChiaveNuovoTicket
        Catch ex As Exception
            If DBSysTran IsNot Nothing Then DBSysTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            '-- Chiudo eventuali connessioni rimaste aperte
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function
    Public Function CopiaTicket(ByRef DBSys As Odbc.OdbcConnection, ByRef DBSysTran As Odbc.OdbcTransaction, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal ChiaveTicketPadreCopia As Integer, ByVal SpostamentoGGDate As Integer,
                                         ByVal CopiaAllegati As Boolean, ByVal CopiaAllegatiFigli As Boolean,
                                         ByVal MantieniUtenteAssegnato As Boolean, ByVal UtenteAssegnaCopiati As FunzioniPegasoWeb.StrutturaUtente,
                                         ByVal GruppoAssegnaCopiati As FunzioniPegasoWeb.StrutturaGruppo,
                                         ByVal CreaNuovaVersione As Boolean, ByVal ValueRicorsivo As Ricorsivo,
                                         ByVal InsInAllestimento As Boolean, Optional ByVal UsaNuovaDescrizione As Boolean = False,
                                         Optional ByVal NuovaDescrizione As String = "", Optional ByVal NoteVersione As String = "",
                                         Optional ByVal CopiaAttivita As Boolean = True, Optional ByVal MantieniCoinvolti As Boolean = True, Optional ByVal ListaUtentiCoinvolti As String = "") As Integer
        ' Any exception in here, including one after dependencies were already inserted, ends in
        ' -1, which makes the outer overloads roll back.
        Try
            ' As read below, CopieTicket maps a source key to its copy's key, NuoviTicket maps a
            ' copy's key to its Ticket, TicketSorgente maps a source key to its Ticket, and both
            ' lists hold source keys.
            Dim CopieTicket As New Dictionary(Of Integer, Integer)(), NuoviTicket As New Dictionary(Of Integer, Ticket), TicketSorgente As New Dictionary(Of Integer, Ticket)(),
                ListaChiaviTicketCopiato As New List(Of Integer), ListaChiaviTasks As New List(Of Integer)
            Dim NuovaChiave As Integer = CopiaTicket(DBSys, DBSysTran, DBdata, DBdataTran, Chiave, ChiaveTicketPadreCopia, SpostamentoGGDate, CopiaAllegati, CopiaAllegatiFigli,
                                    MantieniUtenteAssegnato, UtenteAssegnaCopiati, GruppoAssegnaCopiati, CreaNuovaVersione, ValueRicorsivo,
                                    InsInAllestimento, CopieTicket, NuoviTicket, TicketSorgente, ListaChiaviTicketCopiato, ListaChiaviTasks,
                                    UsaNuovaDescrizione, NuovaDescrizione, NoteVersione, CopiaAttivita, MantieniCoinvolti, ListaUtentiCoinvolti)
            ' A non-positive key from the copy stops the method before any dependency or folder
            ' work is done.
            If NuovaChiave <= 0 Then Throw New Exception("er_CopiaTicket_" & Chiave)

            '-- Rimappo le sole dipendenze
            Dim AlberoTicketDerivati As List(Of Ticket) = RecuperaAlberoTaskDerivatiDaProject(DBdata, DBdataTran, Chiave, False, False)
            ' A Nothing tree means the lookup failed, as opposed to an empty list, which still
            ' lets the root's own links be read.
            If AlberoTicketDerivati Is Nothing Then Throw New Exception("er_RecuperaChiaviAlberoTicket_" & Chiave)
            Dim SQL As String = "SELECT * FROM dt_ticket_dipe WHERE " & Utility.SQL_DittaStato(UsaDittaNuovo, True, "DITTA", "")
            ' Union adds the root key Chiave to the derived keys and drops duplicates, so with
            ' derived keys 12 and 13 and Chiave 10 both IN lists read 12,13,10; a link is read
            ' when either of its ends is in that set.
            SQL &= " AND ( TICKET IN (" & String.Join(",", (From P As Ticket In AlberoTicketDerivati Select ChiaveDerivato = P.Chiave).Union({Chiave})) & ") "
            SQL &= " OR TICKETDIPENDENTE IN (" & String.Join(",", (From P As Ticket In AlberoTicketDerivati Select ChiaveDerivato = P.Chiave).Union({Chiave})) & "))"
            Dim DitteLink As List(Of Dipendenza) = (From R As DataRow In Utility.GetIEnumerable(DBdata, DBdataTran, SQL) Select RiempiStrutturaDipendenza(R)).ToList
            For Each Lnk As Dipendenza In DitteLink
                ' Only links with both ends in CopieTicket are remapped. A link to a ticket outside
                ' the copied set is not copied.
                If Not CopieTicket.ContainsKey(Lnk.ChiaveTicket) OrElse Not CopieTicket.ContainsKey(Lnk.ChiaveTicketDipendente) Then Continue For
                ' The link is re-created between the copies with the same type, blocking flag and
                ' notification flag; with CopieTicket {10:50, 11:51}, a link 10→11 becomes 50→51.
                Dim CodErr As String = InserisciDipendenza(DBdata, DBdataTran, CopieTicket(Lnk.ChiaveTicket), CopieTicket(Lnk.ChiaveTicketDipendente), Lnk.Tipo, Lnk.NonBloccante, Lnk.GeneraNotifica)
                ' An empty code means success; any other code aborts the copy.
                If CodErr <> "" Then Throw New Exception(CodErr)
            Next

            '-- Se le varie app di microsoft sono configurate, ricollego le configurazioni per gestione ticket
            Dim FoldersCopiati As New List(Of Tuple(Of String, String))(), FoldersDestinazione As New List(Of Tuple(Of String, String))()
            ' The folder work runs only when the Microsoft integration is configured and has a
            ' "GestioneTicket" document entry.
            If FunzioniMicrosoft.MSConfigured AndAlso FunzioniMicrosoft.MSHelper.GetDocumentsConfiguration().ContainsKey("GestioneTicket") Then
                '-- Ricollego tutte le eventuali cartelle dei ticket principali (compreso questo)
                '-- Se la chiave padre ha una sottocartella SPECIFICA nella cartella padre, questa viene ricollegata al figlio.
                Dim TicketRicollegatiSpecifici As New Dictionary(Of String, Integer)
                ' First pass: pairs the folder of each copied ticket with its copy's folder,
                ' keeping only top-level, non-overlapping pairs.
                For Each CopiedTicketID As Integer In ListaChiaviTicketCopiato
                    '- Recupero il percorso sorgente
                    Dim TicketSource As Ticket = TicketSorgente(CopiedTicketID), TicketDest As Ticket = NuoviTicket(CopieTicket(CopiedTicketID))
                    Dim PathGTSource As FunzioniMicrosoft.DocumentPath
                    Dim PathGTDest As FunzioniMicrosoft.DocumentPath
                    ' A path stored on the source ticket takes precedence; otherwise it is derived
                    ' from the app configuration for that key.
                    If TicketSource.PercorsoSharepoint.IsEmpty Then PathGTSource = FunzioniMicrosoft.RecuperaPercorsoDaConfApp(DBSys, DBSysTran, DBdata, DBdataTran, Login, "GestioneTicket", TicketSource.Chiave, False) Else PathGTSource = New FunzioniMicrosoft.DocumentPath(TicketSource.PercorsoSharepoint)
                    PathGTDest = FunzioniMicrosoft.RecuperaPercorsoDaConfApp(DBSys, DBSysTran, DBdata, DBdataTran, Login, "GestioneTicket", TicketDest.Chiave, False)
                    ' A pair is kept when both paths are non-empty and differ, and the destination
                    ' does not lie inside the source. No recorded pair may share its source or
                    ' destination, and its source must not lie under a recorded source, so later
                    ' nested sources are skipped.
                    If PathGTSource IsNot Nothing AndAlso PathGTSource.Path.IsNotEmpty AndAlso PathGTDest IsNot Nothing AndAlso PathGTDest.Path.IsNotEmpty AndAlso
                            PathGTSource <> PathGTDest AndAlso Not PathGTDest.ToString.StartsWith(PathGTSource) AndAlso
                            FoldersCopiati.All(Function(F As Tuple(Of String, String)) PathGTSource <> F.Item1 AndAlso PathGTDest <> F.Item2 AndAlso
                                               Not PathGTSource.ToString.StartsWith(F.Item1)) Then
                        ' Pairs are stored as strings; the grouping step below compares and sorts
                        ' them by text prefix.
                        FoldersCopiati.Add(New Tuple(Of String, String)(PathGTSource, PathGTDest))
                        '-- Segno i ticket che hanno sotto le sue cartelle specifiche
                        TicketRicollegatiSpecifici(PathGTSource) = TicketDest.Chiave
                    End If
                Next
                '-- Ora gestisco l'eventuale cartella creata con lo stesso ID dei ticket duplicati e che era collegata al ticket CLONATO
                Dim TicketRicollegatiComuni As New Dictionary(Of String, Integer)
                ' Second pass: collects tickets whose copy's folder lies inside a folder recorded
                ' in the first pass.
                For Each CopiedTicketID As Integer In ListaChiaviTasks
                    '- Recupero il percorso sorgente
                    Dim TicketSource As Ticket = TicketSorgente(CopiedTicketID), TicketDest As Ticket = NuoviTicket(CopieTicket(CopiedTicketID))
                    Dim PathGTSource As FunzioniMicrosoft.DocumentPath
                    Dim PathGTDest As FunzioniMicrosoft.DocumentPath
                    '-- se presente il ticket sorgente NON è stato clonato (resta invariato)
                    If TicketSource.PercorsoSharepoint.IsEmpty Then PathGTSource = FunzioniMicrosoft.RecuperaPercorsoDaConfApp(DBSys, DBSysTran, DBdata, DBdataTran, Login, "GestioneTicket", TicketSource.Chiave, False) Else PathGTSource = New FunzioniMicrosoft.DocumentPath(TicketSource.PercorsoSharepoint)
                    '-- Devo prendere il percorso del padre clonato
                    PathGTDest = FunzioniMicrosoft.RecuperaPercorsoDaConfApp(DBSys, DBSysTran, DBdata, DBdataTran, Login, "GestioneTicket", TicketDest.Chiave, False)
                    ' An empty string stands in when no destination path was found, so ToString is
                    ' never called on Nothing.
                    Dim PercorsoPadre As String = If(PathGTDest IsNot Nothing, PathGTDest.ToString, "")
                    ' Kept only when the copy's folder lies strictly below some first-pass
                    ' destination, starting with it but equal to none of them, so first-pass roots
                    ' themselves are excluded.
                    If PathGTSource IsNot Nothing AndAlso PathGTSource.Path.IsNotEmpty AndAlso PathGTDest IsNot Nothing AndAlso PathGTDest.Path.IsNotEmpty AndAlso
                            PathGTSource <> PathGTDest AndAlso
                            FoldersCopiati.Any(Function(F As Tuple(Of String, String)) PercorsoPadre.StartsWith(F.Item2)) AndAlso
                            FoldersCopiati.All(Function(F As Tuple(Of String, String)) PercorsoPadre <> F.Item2) Then
                        FoldersDestinazione.Add(New Tuple(Of String, String)(PathGTSource, PathGTDest))
                        '-- Segno i ticket che hanno la stessa cartella collegata
                        TicketRicollegatiComuni(PathGTSource) = TicketDest.Chiave
                    End If
                Next

                '-- Raggruppo le cartelle copiate: le sottocartelle seguono la cartella comune che le contiene
                Dim CartelleOrdinate As IOrderedEnumerable(Of Tuple(Of String, String)) = From E As Tuple(Of String, String) In FoldersCopiati Order By E.Item1
                ' With no first-pass pairs there is nothing to relink and no background task is
                ' started.
                If CartelleOrdinate.Count > 0 Then
                    ' Sorting by source path puts each folder before the folders whose paths begin
                    ' with it, so the first entry always starts a new common group.
                    Dim FolderComune As Tuple(Of String, String) = CartelleOrdinate.First
                    Dim CartelleComuni As New Dictionary(Of String, String) From {{FolderComune.Item1, FolderComune.Item2}}
                    Dim SottoCartelle As New Dictionary(Of String, Dictionary(Of String, String))
                    Dim CartelleSorgenti As New Dictionary(Of String, List(Of String))
                    For Each F As Tuple(Of String, String) In CartelleOrdinate.Skip(1)
                        ' A pair counts as a subfolder when both its source and destination start
                        ' with the current group's. For sorted pairs (/A,/B), (/A/x,/B/y),
                        ' (/C,/D), /A/x joins group /A and /C opens a new group.
                        If F.Item1.StartsWith(FolderComune.Item1) AndAlso F.Item2.StartsWith(FolderComune.Item2) Then
                            '-- Se l'elemento non ha ancora alcuna sottocartella allora va inizializzato il suo elemento
                            Dim SottocartelleComune As Dictionary(Of String, String) = Nothing
                            If SottoCartelle.TryGetValue(FolderComune.Item1, SottocartelleComune) = False Then
                                SottocartelleComune = New Dictionary(Of String, String)
                                SottoCartelle.Add(FolderComune.Item1, SottocartelleComune)
                            End If
                            ' The key is the subfolder's source path rebased under the group's
                            ' destination, and the value is the last non-empty segment of its own
                            ' destination; in the example the key is the path of /B/x and the
                            ' value is y.
                            SottocartelleComune.Add(New FunzioniMicrosoft.DocumentPath(F.Item1.Replace(FolderComune.Item1, FolderComune.Item2)).Path, F.Item2.Split("/"c).WhereNotEmpty.Last)
                        Else
                            ' Any pair outside the current group becomes the new group; its source
                            ' is unique because the first pass rejected duplicate sources.
                            FolderComune = F
                            CartelleComuni.Add(F.Item1, F.Item2)
                        End If
                    Next
                    '-- Controllo solo le cartelle comuni (se il genitore ha SOTTOCARTELLE deve essere ricollegato anche il figlio)
                    For Each FD As Tuple(Of String, String) In FoldersDestinazione
                        ' Each second-pass folder is attached to every common group whose
                        ' destination contains the copy's folder.
                        For Each FS As KeyValuePair(Of String, String) In CartelleComuni
                            If FD.Item2.StartsWith(FS.Value) Then
                                '-- Se l'elemento non ha ancora alcuna sottocartella allora va inizializzato il suo elemento di lista
                                Dim Sorgenti As List(Of String) = Nothing
                                If CartelleSorgenti.TryGetValue(FS.Key, Sorgenti) = False Then
                                    Sorgenti = New List(Of String)
                                    CartelleSorgenti.Add(FS.Key, Sorgenti)
                                End If
                                ' The stored path is the task's source folder rebased from the
                                ' group's source onto its destination.
                                Sorgenti.Add(New FunzioniMicrosoft.DocumentPath(FD.Item1.Replace(FS.Key, FS.Value)).Path)
                            End If
                        Next
                    Next
                    ' The relinking runs on a thread-pool task that is not awaited, so the key is
                    ' returned without waiting for it, and its errors do not reach this Catch.
                    Task.Run(Sub() RicollegaCartelleTicket(TicketRicollegatiSpecifici, CartelleComuni, SottoCartelle, CartelleSorgenti))
                End If
            End If

            '-- Se sono arrivato qui allora è andato tutto bene
            Return NuovaChiave
        Catch ex As Exception
            ' Errors are logged with the current user and reported as -1, which the outer
            ' overloads turn into a rollback.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
End Class
