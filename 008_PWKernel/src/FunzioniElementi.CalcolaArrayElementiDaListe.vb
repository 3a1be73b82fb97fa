' Builds one deduplicated list of entity codes from a comma-separated string of send-list keys.
' For each key it first reads the list's manual additions and exclusions from dt_entilist, then
' loads the list's saved filter rows from dt_entilist_fil. Each filter that has a value is run
' against an_enti, or an_enti_cont for assigned documents, in a fixed order. Only codes returned
' by every filter that is set are kept. These surviving codes, optionally minus the list's
' exclusions, plus its manual additions, are merged into one result shared by all lists. Every
' query runs on the caller's connection, and inside the caller's transaction when one is passed.
Imports System.Data.Odbc

Partial Public Class FunzioniElementi

    ''' <summary>
    ''' Ricava gli elementi delle liste di invio applicando i filtri salvati per ciascuna lista
    ''' </summary>
    ''' <remarks></remarks>
    Public Function CalcolaArrayElementiDaListe(ByRef DBdata As OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ListeDiInvio As String, ByRef PresenzaFiltri As Boolean, FiltraEleEsclusi As Boolean) As ArrayList
        ' Any exception in any list ends the whole call with Nothing rather than a partial list.
        ' This covers database errors and an unparsable boolean filter value. Callers must
        ' therefore tell Nothing apart from an empty ArrayList, which means no matches.
        Try

            ' MTN is the result built up across all lists. Codes are appended in the order they
            ' are first reached and never repeated, so a code produced by two lists appears once,
            ' at the position where the earlier list placed it.
            Dim MTN As New ArrayList
            ' An empty ListeDiInvio skips all queries and returns an empty ArrayList, not Nothing.
            ' PresenzaFiltri is then left exactly as the caller passed it.
            If ListeDiInvio <> "" Then
                ' Keys are split on commas without trimming. For example, "A, B" yields "A" and "
                ' B", and the second key is looked up with its leading space, so it only matches a
                ' CHIAVE that really starts with a space.
                Dim VetliSta As String() = ListeDiInvio.Split(",")

                For Each strElem As String In VetliSta
                    ' Empty entries, such as those from "A,,B" or a trailing comma, are skipped
                    ' instead of being queried.
                    If strElem <> "" Then
                        ' These two hold the list's comma-separated manual additions and
                        ' exclusions. They stay empty when no dt_entilist row has this key, and
                        ' that is not treated as an error.
                        Dim elementiAggiunti As String = ""
                        Dim elementiEsclusi As String = ""
                        Dim listaKey As String = strElem
                        Dim StrSQL As String

                        'rec lista
                        StrSQL = "SELECT ELEMENTIESCLUSI,ELEMENTIAGGIUNTI FROM dt_entilist WHERE CHIAVE=?"
                        ' A single Cmd variable is reused for every query of this list, and each
                        ' assignment below replaces the previous command.
                        Dim Cmd As Odbc.OdbcCommand = Nothing
                        Dim DTB As OdbcDataAdapter
                        Dim Tbl As New DataTable
                        ' When the connection has a pending local transaction, ADO.NET requires
                        ' each command to be enlisted in it, or execution fails. For this reason
                        ' every query in this method chooses its constructor by whether DBdataTran
                        ' is Nothing.
                        If DBdataTran Is Nothing Then
                            Cmd = New Odbc.OdbcCommand(StrSQL, DBdata)
                        Else
                            Cmd = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
                        End If
                        ' ODBC binds ? markers by position, not by name, so the "@..." names used
                        ' throughout are only labels. What matters is that parameters are added in
                        ' the same order as their markers appear in the SQL.
                        Cmd.Parameters.AddWithValue("@CHIAVE", listaKey)
                        DTB = New OdbcDataAdapter(Cmd)
                        ' Fill reads all matching rows into Tbl at once, so no reader is left open
                        ' on the connection before the filter queries start.
                        DTB.Fill(Tbl)
                        ' If several rows share the key, the values from the last row read win. If
                        ' there are none, both strings stay empty, so the list gets no exclusions
                        ' and no additions.
                        For Each recL As DataRow In Tbl.Rows
                            ' A NULL in either column becomes an empty string.
                            elementiAggiunti = recL("ELEMENTIAGGIUNTI") & ""
                            elementiEsclusi = recL("ELEMENTIESCLUSI") & ""
                        Next
                        ' Every filter block below follows one protocol on CondizioniPresenti and
                        ' ArrClientiCalcolati. The first filter that has a value loads its result
                        ' as the starting set, and each later one keeps only codes also in its own
                        ' result, so filters combine as AND. The fixed order therefore changes
                        ' only the order of codes, taken from the first filter run, not which
                        ' codes survive.
                        Dim CondizioniPresenti As Boolean
                        ' ArrClientiCalcolati holds the codes matching every filter applied so far
                        ' for the current list. It starts empty for each list, so a list with no
                        ' filters contributes only its manual additions.
                        Dim ArrClientiCalcolati As New ArrayList
                        ' This flag is reset for each list, so one list's filters never narrow
                        ' another list's codes.
                        CondizioniPresenti = True
                        'controllo in quali modi è stata creata la lista
                        StrSQL = "SELECT * FROM dt_entilist_fil WHERE CHIAVELISTA=?"
                        ' All filter rows of the list are loaded once into Tbl. Each block below
                        ' then picks its own field from that table with DataTable.Select on CAMPO.
                        If DBdataTran Is Nothing Then
                            Cmd = New Odbc.OdbcCommand(StrSQL, DBdata)
                        Else
                            Cmd = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
                        End If
                        Cmd.Parameters.AddWithValue("@CHIAVELISTA", listaKey)
                        DTB = New OdbcDataAdapter(Cmd)
                        ' A fresh table is required because Fill into the old one would add the
                        ' filter rows and columns alongside the list row still held there.
                        Tbl = New DataTable
                        DTB.Fill(Tbl)
                        'tipologia
                        Dim Tipologie As String = ""
                        ' Select returns the rows whose CAMPO is 'tipoelemento'. If several exist,
                        ' the last VALORE is used, and a NULL or empty VALORE means this filter is
                        ' not set.
                        For Each recfil In Tbl.Select("CAMPO='tipoelemento'")
                            Tipologie = recfil("VALORE") & ""
                        Next
                        ' A non-empty value is a comma-separated set of TIPO codes, and an entity
                        ' qualifies when its TIPO equals any of them. For example, "C,F" becomes
                        ' IN(?,?) bound to "C" and "F".
                        If Tipologie <> "" Then
                            'prendo tutti quelli richiesti
                            Dim ValoriFiltro As String() = Tipologie.Split(",")
                            ' Every filter query considers only entities whose STATO is empty or
                            ' NULL, and whose DITTA equals the current Login.Azienda or is empty
                            ' or NULL. Entities without a DITTA therefore pass for every company.
                            StrSQL = "SELECT CODICE FROM an_enti  WHERE (STATO='' OR STATO IS NULL) AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                            ' One ? marker is generated per value, so the values are bound as
                            ' parameters instead of being written into the SQL. Values are not
                            ' trimmed, and an empty entry, as in "C,", still gets a marker and
                            ' matches TIPO = ''.
                            StrSQL = StrSQL & " AND TIPO IN(" & String.Join(",", Enumerable.Repeat("?", ValoriFiltro.Length)) & ")"
                            If DBdataTran Is Nothing Then
                                Cmd = New Odbc.OdbcCommand(StrSQL, DBdata)
                            Else
                                Cmd = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
                            End If
                            ' The DITTA parameter is added first because its marker comes before
                            ' the IN list. Appending "" turns a Nothing Login.Azienda into an
                            ' empty string.
                            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                            For Each Valore As String In ValoriFiltro
                                Cmd.Parameters.AddWithValue("@VALORE", Valore)
                            Next
                            Dim RD As OdbcDataReader
                            RD = Cmd.ExecuteReader
                            ' A filter that matches nothing clears the working set outright. Since
                            ' later filters only intersect, the set stays empty, and this list
                            ' then contributes nothing but its manual additions.
                            If Not RD.HasRows Then
                                ArrClientiCalcolati = New ArrayList
                            Else

                                'MI RICAVO TUTTI QUELLI RICHISAT SE PRIMO CRITERIO ALTRIMENTI UNO DOPO L'ALTRO SOLO QUELLI DI QUESTO CONTROLLO
                                Dim ArrClientiNuovi As New ArrayList
                                'caso ne inserisco altri x volta
                                While RD.Read
                                    'carico tutti in primo
                                    If CondizioniPresenti Then
                                        ' This branch runs only for the first filter set on the
                                        ' list, so the whole result becomes the starting set.
                                        ArrClientiCalcolati.Add(RD("CODICE"))
                                    Else
                                        'caso devo escluderli
                                        ArrClientiNuovi.Add(RD("CODICE"))
                                    End If
                                End While
                                ' The intersection runs in two passes: codes missing from the new
                                ' result are collected first and removed afterwards. Removing from
                                ' an ArrayList while a For Each runs over it would throw. For
                                ' example, a set of A,B,C against a new result of B,C,D leaves
                                ' B,C, and D is never added.
                                If Not CondizioniPresenti Then
                                    'vado ad eliminare quelli precedenti che non rispettano nuova condizone
                                    Dim CodiciDaVt As New ArrayList
                                    ' Each code is looked up with ArrayList.IndexOf, which uses
                                    ' Equals, so codes must match exactly, including case and any
                                    ' padding the driver returns.
                                    For Each CodiceV As String In ArrClientiCalcolati
                                        If ArrClientiNuovi.IndexOf(CodiceV) = -1 Then
                                            'se non trovo il codice lo rimuovo
                                            CodiciDaVt.Add(CodiceV)
                                        End If
                                    Next
                                    'e lo rimuovo 
                                    For Each CodiceV As String In CodiciDaVt
                                        ' IndexOf finds the first remaining occurrence. Every
                                        ' occurrence of a missing code was collected, so each
                                        ' removal finds one, and a code held twice is removed
                                        ' twice.
                                        ArrClientiCalcolati.RemoveAt(ArrClientiCalcolati.IndexOf(CodiceV))
                                    Next
                                End If
                            End If
                            ' The reader is closed here so that the next filter can open its own
                            ' reader on the same connection.
                            RD.Close()
                            ' From this point on, every later filter of this list narrows the set
                            ' instead of loading it.
                            CondizioniPresenti = False
                        End If

                        'categoria app
                        Dim Categorie As String = ""
                        For Each RecFil In Tbl.Select("CAMPO='categoriaapp'")
                            ' As with the type filter, the last 'categoriaapp' row supplies a
                            ' comma-separated set, here matched against CATEGORIAAPPARTENENZA.
                            Categorie = RecFil("VALORE") & ""
                        Next
                        If Categorie <> "" Then
                            'prendo tutti quelli richiesti
                            Dim ValoriFiltro As String() = Categorie.Split(",")
                            StrSQL = "SELECT CODICE FROM an_enti  WHERE (STATO='' OR STATO IS NULL) AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                            StrSQL = StrSQL & " AND CATEGORIAAPPARTENENZA IN(" & String.Join(",", Enumerable.Repeat("?", ValoriFiltro.Length)) & ")"
                            If DBdataTran Is Nothing Then
                                Cmd = New Odbc.OdbcCommand(StrSQL, DBdata)
                            Else
                                Cmd = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
                            End If
                            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                            For Each Valore As String In ValoriFiltro
                                Cmd.Parameters.AddWithValue("@VALORE", Valore)
                            Next
                            Dim RD As OdbcDataReader
                            RD = Cmd.ExecuteReader
                            ' An empty result here empties the set even when the type filter
                            ' matched entities, because the filters combine as AND.
                            If Not RD.HasRows Then
                                ArrClientiCalcolati = New ArrayList
                            Else

                                'MI RICAVO TUTTI QUELLI RICHISAT SE PRIMO CRITERIO ALTRIMENTI UNO DOPO L'ALTRO SOLO QUELLI DI QUESTO CONTROLLO
                                Dim ArrClientiNuovi As New ArrayList
                                'caso ne inserisco altri x volta
                                While RD.Read
                                    'carico tutti in primo
                                    If CondizioniPresenti Then
                                        ' This branch is reached only when no 'tipoelemento' value
                                        ' was set, so categoria is the first filter run.
                                        ArrClientiCalcolati.Add(RD("CODICE"))
                                    Else
                                        'caso devo escluderli
                                        ArrClientiNuovi.Add(RD("CODICE"))
                                    End If
                                End While
                                If Not CondizioniPresenti Then
                                    'vado ad eliminare quelli precedenti che non rispettano nuova condizone
                                    Dim CodiciDaVt As New ArrayList
                                    For Each CodiceV As String In ArrClientiCalcolati
                                        If ArrClientiNuovi.IndexOf(CodiceV) = -1 Then
                                            'se non trovo il codice lo rimuovo
                                            CodiciDaVt.Add(CodiceV)
                                        End If
                                    Next
                                    'e lo rimuovo 
                                    For Each CodiceV As String In CodiciDaVt
                                        ArrClientiCalcolati.RemoveAt(ArrClientiCalcolati.IndexOf(CodiceV))
                                    Next
                                End If
                            End If
                            RD.Close()
                            ' Reached only when a categoria value was set, so a missing row leaves
                            ' the flag as the earlier filters set it.
                            CondizioniPresenti = False
                        End If

                        'solo clienti con clienti fatture chiesto
                        Dim ConChiedo As Boolean = False
                        For Each recFil In Tbl.Select("CAMPO='checksoloclientifatturazione'")
                            ' The stored text is read with Boolean.Parse, which accepts "True" or
                            ' "False" in any case, with surrounding spaces. An empty or any other
                            ' value throws, and the Catch then makes the whole call return
                            ' Nothing.
                            ConChiedo = Boolean.Parse(recFil("VALORE") & "")
                        Next
                        ' When the value is False or the row is absent, the filter is skipped
                        ' entirely rather than applied as its negation.
                        If ConChiedo Then
                            'prendo tutti quelli richiesti
                            StrSQL = "SELECT CODICE FROM an_enti  WHERE (STATO='' OR STATO IS NULL) AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                            ' This condition keeps only entities that are their own billing
                            ' client, by comparing two columns of the same row, so no value list
                            ' is needed.
                            StrSQL = StrSQL & " AND CLIENTEFATTURAZIONE = CODICE "
                            If DBdataTran Is Nothing Then
                                Cmd = New Odbc.OdbcCommand(StrSQL, DBdata)
                            Else
                                Cmd = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
                            End If
                            ' DITTA is the only marker in this query, so it is the only parameter.
                            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                            Dim RD As OdbcDataReader
                            RD = Cmd.ExecuteReader
                            If Not RD.HasRows Then
                                ArrClientiCalcolati = New ArrayList
                            Else

                                'MI RICAVO TUTTI QUELLI RICHISAT SE PRIMO CRITERIO ALTRIMENTI UNO DOPO L'ALTRO SOLO QUELLI DI QUESTO CONTROLLO
                                Dim ArrClientiNuovi As New ArrayList
                                'caso ne inserisco altri x volta
                                While RD.Read
                                    'carico tutti in primo
                                    If CondizioniPresenti Then
                                        ArrClientiCalcolati.Add(RD("CODICE"))
                                    Else
                                        'caso devo escluderli
                                        ArrClientiNuovi.Add(RD("CODICE"))
                                    End If
                                End While
                                If Not CondizioniPresenti Then
                                    'vado ad eliminare quelli precedenti che non rispettano nuova condizone
                                    Dim CodiciDaVt As New ArrayList
                                    For Each CodiceV As String In ArrClientiCalcolati
                                        If ArrClientiNuovi.IndexOf(CodiceV) = -1 Then
                                            'se non trovo il codice lo rimuovo
                                            CodiciDaVt.Add(CodiceV)
                                        End If
                                    Next
                                    'e lo rimuovo 
                                    For Each CodiceV As String In CodiciDaVt
                                        ArrClientiCalcolati.RemoveAt(ArrClientiCalcolati.IndexOf(CodiceV))
                                    Next
                                End If
                            End If
                            RD.Close()
                            CondizioniPresenti = False
                        End If

                        'clienti fatturazione
                        Dim ClientiF As String = ""
                        For Each RecFil In Tbl.Select("CAMPO='clientefatturazione'")
                            ClientiF = RecFil("VALORE") & ""
                        Next
                        ' A non-empty value lists billing-client codes, and an entity qualifies
                        ' when its CLIENTEFATTURAZIONE is one of them. Combined with the previous
                        ' check, only entities that bill themselves and whose own code is listed
                        ' would survive.
                        If ClientiF <> "" Then
                            'prendo tutti quelli richiesti
                            Dim ValoriFiltro As String() = ClientiF.Split(",")
                            StrSQL = "SELECT CODICE FROM an_enti  WHERE (STATO='' OR STATO IS NULL) AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                            StrSQL = StrSQL & " AND CLIENTEFATTURAZIONE IN (" & String.Join(",", Enumerable.Repeat("?", ValoriFiltro.Length)) & ")"
                            If DBdataTran Is Nothing Then
                                Cmd = New Odbc.OdbcCommand(StrSQL, DBdata)
                            Else
                                Cmd = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
                            End If
                            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                            For Each Valore As String In ValoriFiltro
                                Cmd.Parameters.AddWithValue("@VALORE", Valore)
                            Next
                            Dim RD As OdbcDataReader
                            RD = Cmd.ExecuteReader
                            ' As in every block, no rows means an empty set for the rest of this
                            ' list, whatever earlier filters found.
                            If Not RD.HasRows Then
                                ArrClientiCalcolati = New ArrayList
                            Else

                                'MI RICAVO TUTTI QUELLI RICHISAT SE PRIMO CRITERIO ALTRIMENTI UNO DOPO L'ALTRO SOLO QUELLI DI QUESTO CONTROLLO
                                Dim ArrClientiNuovi As New ArrayList
                                'caso ne inserisco altri x volta
                                While RD.Read
                                    'carico tutti in primo
                                    If CondizioniPresenti Then
                                        ArrClientiCalcolati.Add(RD("CODICE"))
                                    Else
                                        'caso devo escluderli
                                        ArrClientiNuovi.Add(RD("CODICE"))
                                    End If
                                End While
                                If Not CondizioniPresenti Then
                                    'vado ad eliminare quelli precedenti che non rispettano nuova condizone
                                    Dim CodiciDaVt As New ArrayList
                                    For Each CodiceV As String In ArrClientiCalcolati
                                        If ArrClientiNuovi.IndexOf(CodiceV) = -1 Then
                                            'se non trovo il codice lo rimuovo
                                            CodiciDaVt.Add(CodiceV)
                                        End If
                                    Next
                                    'e lo rimuovo 
                                    For Each CodiceV As String In CodiciDaVt
                                        ArrClientiCalcolati.RemoveAt(ArrClientiCalcolati.IndexOf(CodiceV))
                                    Next
                                End If
                            End If
                            RD.Close()
                            CondizioniPresenti = False
                        End If

                        'area
                        Dim AreaS As String = ""
                        For Each recFil In Tbl.Select("CAMPO='areamanager'")
                            AreaS = recFil("VALORE") & ""
                        Next
                        ' A comma-separated set matched against AREAMANAGER, with the same
                        ' first-load or intersect behaviour as the blocks above.
                        If AreaS <> "" Then
                            'prendo tutti quelli richiesti
                            Dim ValoriFiltro As String() = AreaS.Split(",")
                            StrSQL = "SELECT CODICE FROM an_enti  WHERE (STATO='' OR STATO IS NULL) AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                            StrSQL = StrSQL & " AND AREAMANAGER IN (" & String.Join(",", Enumerable.Repeat("?", ValoriFiltro.Length)) & ")"
                            If DBdataTran Is Nothing Then
                                Cmd = New Odbc.OdbcCommand(StrSQL, DBdata)
                            Else
                                Cmd = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
                            End If
                            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                            For Each Valore As String In ValoriFiltro
                                Cmd.Parameters.AddWithValue("@VALORE", Valore)
                            Next
                            Dim RD As OdbcDataReader
                            RD = Cmd.ExecuteReader
                            ' An area value that matches no active entity of the company leaves
                            ' this list with no filtered codes.
                            If Not RD.HasRows Then
                                ArrClientiCalcolati = New ArrayList
                            Else

                                'MI RICAVO TUTTI QUELLI RICHISAT SE PRIMO CRITERIO ALTRIMENTI UNO DOPO L'ALTRO SOLO QUELLI DI QUESTO CONTROLLO
                                Dim ArrClientiNuovi As New ArrayList
                                'caso ne inserisco altri x volta
                                While RD.Read
                                    'carico tutti in primo
                                    If CondizioniPresenti Then
                                        ArrClientiCalcolati.Add(RD("CODICE"))
                                    Else
                                        'caso devo escluderli
                                        ArrClientiNuovi.Add(RD("CODICE"))
                                    End If
                                End While
                                If Not CondizioniPresenti Then
                                    'vado ad eliminare quelli precedenti che non rispettano nuova condizone
                                    Dim CodiciDaVt As New ArrayList
                                    For Each CodiceV As String In ArrClientiCalcolati
                                        If ArrClientiNuovi.IndexOf(CodiceV) = -1 Then
                                            'se non trovo il codice lo rimuovo
                                            CodiciDaVt.Add(CodiceV)
                                        End If
                                    Next
                                    'e lo rimuovo 
                                    For Each CodiceV As String In CodiciDaVt
                                        ArrClientiCalcolati.RemoveAt(ArrClientiCalcolati.IndexOf(CodiceV))
                                    Next
                                End If
                            End If
                            RD.Close()
                            CondizioniPresenti = False
                        End If

                        'capozona
                        Dim capoz As String = ""
                        For Each RecFil In Tbl.Select("CAMPO='capozona'")
                            capoz = RecFil("VALORE") & ""
                        Next
                        ' A comma-separated set matched against CAPOZONA. The values are passed
                        ' untrimmed, so "1, 2" looks for "1" and " 2".
                        If capoz <> "" Then
                            'prendo tutti quelli richiesti
                            Dim ValoriFiltro As String() = capoz.Split(",")
                            StrSQL = "SELECT CODICE FROM an_enti  WHERE (STATO='' OR STATO IS NULL) AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                            StrSQL = StrSQL & " AND CAPOZONA IN (" & String.Join(",", Enumerable.Repeat("?", ValoriFiltro.Length)) & ")"
                            If DBdataTran Is Nothing Then
                                Cmd = New Odbc.OdbcCommand(StrSQL, DBdata)
                            Else
                                Cmd = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
                            End If
                            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                            For Each Valore As String In ValoriFiltro
                                Cmd.Parameters.AddWithValue("@VALORE", Valore)
                            Next
                            Dim RD As OdbcDataReader
                            RD = Cmd.ExecuteReader
                            If Not RD.HasRows Then
                                ArrClientiCalcolati = New ArrayList
                            Else

                                'MI RICAVO TUTTI QUELLI RICHISAT SE PRIMO CRITERIO ALTRIMENTI UNO DOPO L'ALTRO SOLO QUELLI DI QUESTO CONTROLLO
                                Dim ArrClientiNuovi As New ArrayList
                                'caso ne inserisco altri x volta
                                While RD.Read
                                    'carico tutti in primo
                                    If CondizioniPresenti Then
                                        ArrClientiCalcolati.Add(RD("CODICE"))
                                    Else
                                        'caso devo escluderli
                                        ArrClientiNuovi.Add(RD("CODICE"))
                                    End If
                                End While
                                If Not CondizioniPresenti Then
                                    'vado ad eliminare quelli precedenti che non rispettano nuova condizone
                                    Dim CodiciDaVt As New ArrayList
                                    For Each CodiceV As String In ArrClientiCalcolati
                                        If ArrClientiNuovi.IndexOf(CodiceV) = -1 Then
                                            'se non trovo il codice lo rimuovo
                                            CodiciDaVt.Add(CodiceV)
                                        End If
                                    Next
                                    'e lo rimuovo 
                                    For Each CodiceV As String In CodiciDaVt
                                        ArrClientiCalcolati.RemoveAt(ArrClientiCalcolati.IndexOf(CodiceV))
                                    Next
                                End If
                            End If
                            RD.Close()
                            ' The flag is cleared after every applied filter, whether or not it
                            ' was the first.
                            CondizioniPresenti = False
                        End If

                        'consorzio
                        Dim cons As String = ""
                        For Each RecFil In Tbl.Select("CAMPO='consorzio'")
                            cons = RecFil("VALORE") & ""
                        Next
                        ' A comma-separated set matched against CONSORZIO, which narrows the set
                        ' built so far or starts it when no earlier filter was set.
                        If cons <> "" Then
                            'prendo tutti quelli richiesti
                            Dim ValoriFiltro As String() = cons.Split(",")
                            StrSQL = "SELECT CODICE FROM an_enti  WHERE (STATO='' OR STATO IS NULL) AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                            StrSQL = StrSQL & " AND CONSORZIO IN (" & String.Join(",", Enumerable.Repeat("?", ValoriFiltro.Length)) & ")"
                            If DBdataTran Is Nothing Then
                                Cmd = New Odbc.OdbcCommand(StrSQL, DBdata)
                            Else
                                Cmd = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
                            End If
                            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                            For Each Valore As String In ValoriFiltro
                                Cmd.Parameters.AddWithValue("@VALORE", Valore)
                            Next
                            Dim RD As OdbcDataReader
                            RD = Cmd.ExecuteReader
                            If Not RD.HasRows Then
                                ArrClientiCalcolati = New ArrayList
                            Else

                                'MI RICAVO TUTTI QUELLI RICHISAT SE PRIMO CRITERIO ALTRIMENTI UNO DOPO L'ALTRO SOLO QUELLI DI QUESTO CONTROLLO
                                Dim ArrClientiNuovi As New ArrayList
                                'caso ne inserisco altri x volta
                                While RD.Read
                                    'carico tutti in primo
                                    If CondizioniPresenti Then
                                        ArrClientiCalcolati.Add(RD("CODICE"))
                                    Else
                                        'caso devo escluderli
                                        ArrClientiNuovi.Add(RD("CODICE"))
                                    End If
                                End While
                                If Not CondizioniPresenti Then
                                    'vado ad eliminare quelli precedenti che non rispettano nuova condizone
                                    Dim CodiciDaVt As New ArrayList
                                    For Each CodiceV As String In ArrClientiCalcolati
                                        If ArrClientiNuovi.IndexOf(CodiceV) = -1 Then
                                            'se non trovo il codice lo rimuovo
                                            CodiciDaVt.Add(CodiceV)
                                        End If
                                    Next
                                    'e lo rimuovo 
                                    For Each CodiceV As String In CodiciDaVt
                                        ArrClientiCalcolati.RemoveAt(ArrClientiCalcolati.IndexOf(CodiceV))
                                    Next
                                End If
                            End If
                            RD.Close()
                            CondizioniPresenti = False
                        End If

                        'associazione
                        Dim associazione As String = ""
                        For Each RecFil In Tbl.Select("CAMPO='associazione'")
                            associazione = RecFil("VALORE") & ""
                        Next
                        ' A comma-separated set matched against ASSOCIAZIONE, bound after DITTA in
                        ' the same order as its markers.
                        If associazione <> "" Then
                            'prendo tutti quelli richiesti
                            Dim ValoriFiltro As String() = associazione.Split(",")
                            StrSQL = "SELECT CODICE FROM an_enti  WHERE (STATO='' OR STATO IS NULL) AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                            StrSQL = StrSQL & " AND ASSOCIAZIONE IN (" & String.Join(",", Enumerable.Repeat("?", ValoriFiltro.Length)) & ")"
                            If DBdataTran Is Nothing Then
                                Cmd = New Odbc.OdbcCommand(StrSQL, DBdata)
                            Else
                                Cmd = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
                            End If
                            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                            For Each Valore As String In ValoriFiltro
                                Cmd.Parameters.AddWithValue("@VALORE", Valore)
                            Next
                            Dim RD As OdbcDataReader
                            RD = Cmd.ExecuteReader
                            If Not RD.HasRows Then
                                ArrClientiCalcolati = New ArrayList
                            Else

                                'MI RICAVO TUTTI QUELLI RICHISAT SE PRIMO CRITERIO ALTRIMENTI UNO DOPO L'ALTRO SOLO QUELLI DI QUESTO CONTROLLO
                                Dim ArrClientiNuovi As New ArrayList
                                'caso ne inserisco altri x volta
                                While RD.Read
                                    'carico tutti in primo
                                    If CondizioniPresenti Then
                                        ArrClientiCalcolati.Add(RD("CODICE"))
                                    Else
                                        'caso devo escluderli
                                        ArrClientiNuovi.Add(RD("CODICE"))
                                    End If
                                End While
                                If Not CondizioniPresenti Then
                                    'vado ad eliminare quelli precedenti che non rispettano nuova condizone
                                    Dim CodiciDaVt As New ArrayList
                                    For Each CodiceV As String In ArrClientiCalcolati
                                        If ArrClientiNuovi.IndexOf(CodiceV) = -1 Then
                                            'se non trovo il codice lo rimuovo
                                            CodiciDaVt.Add(CodiceV)
                                        End If
                                    Next
                                    'e lo rimuovo 
                                    For Each CodiceV As String In CodiciDaVt
                                        ArrClientiCalcolati.RemoveAt(ArrClientiCalcolati.IndexOf(CodiceV))
                                    Next
                                End If
                            End If
                            RD.Close()
                            CondizioniPresenti = False
                        End If

                        'agente
                        Dim agente As String = ""
                        For Each RecFil In Tbl.Select("CAMPO='agente'")
                            agente = RecFil("VALORE") & ""
                        Next
                        ' A comma-separated set matched against AGENTE. An entity qualifies if its
                        ' AGENTE equals any one of the values.
                        If agente <> "" Then
                            'prendo tutti quelli richiesti
                            Dim ValoriFiltro As String() = agente.Split(",")
                            StrSQL = "SELECT CODICE FROM an_enti  WHERE (STATO='' OR STATO IS NULL) AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                            StrSQL = StrSQL & " AND AGENTE IN (" & String.Join(",", Enumerable.Repeat("?", ValoriFiltro.Length)) & ")"
                            If DBdataTran Is Nothing Then
                                Cmd = New Odbc.OdbcCommand(StrSQL, DBdata)
                            Else
                                Cmd = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
                            End If
                            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                            For Each Valore As String In ValoriFiltro
                                Cmd.Parameters.AddWithValue("@VALORE", Valore)
                            Next
                            Dim RD As OdbcDataReader
                            RD = Cmd.ExecuteReader
                            If Not RD.HasRows Then
                                ArrClientiCalcolati = New ArrayList
                            Else

                                'MI RICAVO TUTTI QUELLI RICHISAT SE PRIMO CRITERIO ALTRIMENTI UNO DOPO L'ALTRO SOLO QUELLI DI QUESTO CONTROLLO
                                Dim ArrClientiNuovi As New ArrayList
                                'caso ne inserisco altri x volta
                                While RD.Read
                                    'carico tutti in primo
                                    If CondizioniPresenti Then
                                        ArrClientiCalcolati.Add(RD("CODICE"))
                                    Else
                                        'caso devo escluderli
                                        ArrClientiNuovi.Add(RD("CODICE"))
                                    End If
                                End While
                                If Not CondizioniPresenti Then
                                    'vado ad eliminare quelli precedenti che non rispettano nuova condizone
                                    Dim CodiciDaVt As New ArrayList
                                    For Each CodiceV As String In ArrClientiCalcolati
                                        If ArrClientiNuovi.IndexOf(CodiceV) = -1 Then
                                            'se non trovo il codice lo rimuovo
                                            CodiciDaVt.Add(CodiceV)
                                        End If
                                    Next
                                    'e lo rimuovo 
                                    For Each CodiceV As String In CodiciDaVt
                                        ArrClientiCalcolati.RemoveAt(ArrClientiCalcolati.IndexOf(CodiceV))
                                    Next
                                End If
                            End If
                            RD.Close()
                            CondizioniPresenti = False
                        End If

                        'ragione
                        Dim RAG As String = ""
                        For Each recFil In Tbl.Select("CAMPO='ragione'")
                            RAG = recFil("VALORE") & ""
                        Next
                        ' Here the whole value is one pattern and is not split on commas. It is
                        ' wrapped in %, so RAGIONE only has to contain it; for example, "SRL"
                        ' becomes "%SRL%", and "A,B" is searched as that literal text. Any % or _
                        ' inside the value keeps its LIKE meaning.
                        If RAG <> "" Then
                            'prendo tutti quelli richiesti
                            StrSQL = "SELECT CODICE FROM an_enti  WHERE (STATO='' OR STATO IS NULL) AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                            StrSQL = StrSQL & " AND RAGIONE LIKE ?"
                            If DBdataTran Is Nothing Then
                                Cmd = New Odbc.OdbcCommand(StrSQL, DBdata)
                            Else
                                Cmd = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
                            End If
                            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                            ' The pattern is bound after DITTA, matching the order of the two
                            ' markers.
                            Cmd.Parameters.AddWithValue("@RAGIONE", "%" & RAG & "%")
                            Dim RD As OdbcDataReader
                            RD = Cmd.ExecuteReader
                            If Not RD.HasRows Then
                                ArrClientiCalcolati = New ArrayList
                            Else

                                'MI RICAVO TUTTI QUELLI RICHISAT SE PRIMO CRITERIO ALTRIMENTI UNO DOPO L'ALTRO SOLO QUELLI DI QUESTO CONTROLLO
                                Dim ArrClientiNuovi As New ArrayList
                                'caso ne inserisco altri x volta
                                While RD.Read
                                    'carico tutti in primo
                                    If CondizioniPresenti Then
                                        ArrClientiCalcolati.Add(RD("CODICE"))
                                    Else
                                        'caso devo escluderli
                                        ArrClientiNuovi.Add(RD("CODICE"))
                                    End If
                                End While
                                If Not CondizioniPresenti Then
                                    'vado ad eliminare quelli precedenti che non rispettano nuova condizone
                                    Dim CodiciDaVt As New ArrayList
                                    For Each CodiceV As String In ArrClientiCalcolati
                                        If ArrClientiNuovi.IndexOf(CodiceV) = -1 Then
                                            'se non trovo il codice lo rimuovo
                                            CodiciDaVt.Add(CodiceV)
                                        End If
                                    Next
                                    'e lo rimuovo 
                                    For Each CodiceV As String In CodiciDaVt
                                        ArrClientiCalcolati.RemoveAt(ArrClientiCalcolati.IndexOf(CodiceV))
                                    Next
                                End If
                            End If
                            RD.Close()
                            CondizioniPresenti = False
                        End If

                        'italia estero
                        Dim ClientiIE As String = ""
                        For Each recFil In Tbl.Select("CAMPO='italiaestero'")
                            ClientiIE = recFil("VALORE") & ""
                        Next
                        If ClientiIE <> "" Then
                            'prendo tutti quelli richiesti
                            StrSQL = "SELECT CODICE FROM an_enti  WHERE (STATO='' OR STATO IS NULL) AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                            ' Only "italia" and "estero" add a condition. Any other value adds
                            ' nothing, so the query returns every entity passing the STATO and
                            ' DITTA test, and the filter still counts as applied.
                            Select Case ClientiIE
                                Case "italia"
                                    ' NAZIONE is compared with the fixed text '82' written into
                                    ' the SQL. An entity with a NULL NAZIONE fails both the
                                    ' "italia" and the "estero" test, because SQL comparisons with
                                    ' NULL are never true.
                                    StrSQL = StrSQL & " AND NAZIONE='" & CStr(82) & "'"
                                Case "estero"
                                    StrSQL = StrSQL & " AND NAZIONE<>'" & CStr(82) & "'"
                            End Select
                            If DBdataTran Is Nothing Then
                                Cmd = New Odbc.OdbcCommand(StrSQL, DBdata)
                            Else
                                Cmd = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
                            End If
                            ' Only DITTA is bound, because the NAZIONE value is already written
                            ' into the SQL.
                            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                            Dim RD As OdbcDataReader
                            RD = Cmd.ExecuteReader
                            If Not RD.HasRows Then
                                ArrClientiCalcolati = New ArrayList
                            Else

                                'MI RICAVO TUTTI QUELLI RICHISAT SE PRIMO CRITERIO ALTRIMENTI UNO DOPO L'ALTRO SOLO QUELLI DI QUESTO CONTROLLO
                                Dim ArrClientiNuovi As New ArrayList
                                'caso ne inserisco altri x volta
                                While RD.Read
                                    'carico tutti in primo
                                    If CondizioniPresenti Then
                                        ArrClientiCalcolati.Add(RD("CODICE"))
                                    Else
                                        'caso devo escluderli
                                        ArrClientiNuovi.Add(RD("CODICE"))
                                    End If
                                End While
                                If Not CondizioniPresenti Then
                                    'vado ad eliminare quelli precedenti che non rispettano nuova condizone
                                    Dim CodiciDaVt As New ArrayList
                                    For Each CodiceV As String In ArrClientiCalcolati
                                        If ArrClientiNuovi.IndexOf(CodiceV) = -1 Then
                                            'se non trovo il codice lo rimuovo
                                            CodiciDaVt.Add(CodiceV)
                                        End If
                                    Next
                                    'e lo rimuovo 
                                    For Each CodiceV As String In CodiciDaVt
                                        ArrClientiCalcolati.RemoveAt(ArrClientiCalcolati.IndexOf(CodiceV))
                                    Next
                                End If
                            End If
                            RD.Close()
                            CondizioniPresenti = False
                        End If

                        'nazione
                        Dim Nazione As String = ""
                        For Each recFil In Tbl.Select("CAMPO='nazione'")
                            Nazione = recFil("VALORE") & ""
                        Next
                        ' A comma-separated set matched against NAZIONE. Combined with the
                        ' italia/estero filter, a contradictory pair leaves the set empty.
                        If Nazione <> "" Then
                            'prendo tutti quelli richiesti
                            Dim ValoriFiltro As String() = Nazione.Split(",")
                            StrSQL = "SELECT CODICE FROM an_enti WHERE (STATO='' OR STATO IS NULL) AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                            StrSQL = StrSQL & " AND NAZIONE IN (" & String.Join(",", Enumerable.Repeat("?", ValoriFiltro.Length)) & ")"
                            If DBdataTran Is Nothing Then
                                Cmd = New Odbc.OdbcCommand(StrSQL, DBdata)
                            Else
                                Cmd = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
                            End If
                            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                            For Each Valore As String In ValoriFiltro
                                Cmd.Parameters.AddWithValue("@VALORE", Valore)
                            Next
                            Dim RD As OdbcDataReader
                            RD = Cmd.ExecuteReader
                            If Not RD.HasRows Then
                                ArrClientiCalcolati = New ArrayList
                            Else

                                'MI RICAVO TUTTI QUELLI RICHISAT SE PRIMO CRITERIO ALTRIMENTI UNO DOPO L'ALTRO SOLO QUELLI DI QUESTO CONTROLLO
                                Dim ArrClientiNuovi As New ArrayList
                                'caso ne inserisco altri x volta
                                While RD.Read
                                    'carico tutti in primo
                                    If CondizioniPresenti Then
                                        ArrClientiCalcolati.Add(RD("CODICE"))
                                    Else
                                        'caso devo escluderli
                                        ArrClientiNuovi.Add(RD("CODICE"))
                                    End If
                                End While
                                If Not CondizioniPresenti Then
                                    'vado ad eliminare quelli precedenti che non rispettano nuova condizone
                                    Dim CodiciDaVt As New ArrayList
                                    For Each CodiceV As String In ArrClientiCalcolati
                                        If ArrClientiNuovi.IndexOf(CodiceV) = -1 Then
                                            'se non trovo il codice lo rimuovo
                                            CodiciDaVt.Add(CodiceV)
                                        End If
                                    Next
                                    'e lo rimuovo 
                                    For Each CodiceV As String In CodiciDaVt
                                        ArrClientiCalcolati.RemoveAt(ArrClientiCalcolati.IndexOf(CodiceV))
                                    Next
                                End If
                            End If
                            RD.Close()
                            CondizioniPresenti = False
                        End If

                        'documenti predisposti
                        Dim Documentiassociati As String = ""
                        For Each recFil In Tbl.Select("CAMPO='documentipredispostiinvio'")
                            Documentiassociati = recFil("VALORE") & ""
                        Next
                        ' Unlike the other filters, this one reads an_enti_cont and takes its
                        ' ELEMENTO column. The codes intersected with the working set therefore
                        ' come from that table, and the STATO and DITTA tests apply to its rows,
                        ' not to an_enti.
                        If Documentiassociati <> "" Then
                            'prendo tutti quelli richiesti
                            StrSQL = "SELECT ELEMENTO FROM an_enti_cont WHERE (STATO='' OR STATO IS NULL) AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                            StrSQL = StrSQL & " AND ("
                            Dim ArrDoc As String() = Documentiassociati.Split(",")
                            For Each DocRic As String In ArrDoc
                                ' One clause is added per requested document. For example, "X,Y"
                                ' produces " AND ( DOCUMENTIASSEGNATI LIKE ? OR DOCUMENTIASSEGNATI
                                ' LIKE ? OR".
                                StrSQL = StrSQL & " DOCUMENTIASSEGNATI LIKE ? OR"
                            Next
                            ' The trailing OR is cut so the group ends with "LIKE ? )". A
                            ' non-empty value always yields at least one clause, so the
                            ' parentheses are never empty.
                            If StrSQL.EndsWith("OR") Then
                                StrSQL = StrSQL.Substring(0, StrSQL.Length - 2)
                            End If
                            StrSQL = StrSQL & ")"
                            If DBdataTran Is Nothing Then
                                Cmd = New Odbc.OdbcCommand(StrSQL, DBdata)
                            Else
                                Cmd = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
                            End If
                            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                            For Each DocRic As String In ArrDoc
                                ' Each document is wrapped in %, so it matches anywhere inside
                                ' DOCUMENTIASSEGNATI; "X" therefore also matches text containing
                                ' "XY". These parameters follow DITTA in the same order as the
                                ' clauses.
                                Cmd.Parameters.AddWithValue("@DOCUMENTO", "%" & DocRic & "%")
                            Next
                            Dim RD As OdbcDataReader
                            RD = Cmd.ExecuteReader
                            If Not RD.HasRows Then
                                ArrClientiCalcolati = New ArrayList
                            Else

                                'MI RICAVO TUTTI QUELLI RICHISAT SE PRIMO CRITERIO ALTRIMENTI UNO DOPO L'ALTRO SOLO QUELLI DI QUESTO CONTROLLO
                                Dim ArrClientiNuovi As New ArrayList
                                'caso ne inserisco altri x volta
                                While RD.Read
                                    'carico tutti in primo
                                    If CondizioniPresenti Then
                                        ' Several an_enti_cont rows can share one ELEMENTO, so
                                        ' this first load may hold repeats. The intersection
                                        ' removes every copy of a missing code, and the merge into
                                        ' MTN keeps only one.
                                        ArrClientiCalcolati.Add(RD("ELEMENTO"))
                                    Else
                                        'caso devo escluderli
                                        ArrClientiNuovi.Add(RD("ELEMENTO"))
                                    End If
                                End While
                                If Not CondizioniPresenti Then
                                    'vado ad eliminare quelli precedenti che non rispettano nuova condizone
                                    Dim CodiciDaVt As New ArrayList
                                    For Each CodiceV As String In ArrClientiCalcolati
                                        If ArrClientiNuovi.IndexOf(CodiceV) = -1 Then
                                            'se non trovo il codice lo rimuovo
                                            CodiciDaVt.Add(CodiceV)
                                        End If
                                    Next
                                    'e lo rimuovo 
                                    For Each CodiceV As String In CodiciDaVt
                                        ArrClientiCalcolati.RemoveAt(ArrClientiCalcolati.IndexOf(CodiceV))
                                    Next
                                End If
                            End If
                            RD.Close()
                            ' After this block the set is final for the list. CondizioniPresenti
                            ' is False if any of the thirteen filters ran.
                            CondizioniPresenti = False
                        End If

                        ' The list's surviving codes are merged into MTN. When no filter was set
                        ' the set is empty, so nothing is added here.
                        For Each C As String In ArrClientiCalcolati
                            ' When FiltraEleEsclusi is False, the list's exclusion text is ignored
                            ' and every filtered code is kept.
                            If FiltraEleEsclusi Then
                                ' The test compares the code with each entry of the
                                ' comma-separated text. For example, with excluded "AB12,CD3",
                                ' code "B1" is not treated as excluded.
                                If Array.IndexOf(elementiEsclusi.Split(","), C) = -1 Then
                                    ' Checking MTN first keeps a code from being added twice when
                                    ' it came from an earlier list or appears twice in the set.
                                    If Not MTN.Contains(C) Then MTN.Add(C)
                                End If
                            Else

                                If Not MTN.Contains(C) Then MTN.Add(C)

                            End If

                        Next
                        ' Manually added entries are appended after exclusion, so they are kept
                        ' even when they also appear in the excluded text. Like the filtered
                        ' codes, they are checked against MTN, so each appears only once.
                        If elementiAggiunti <> "" Then
                            ' Additions are split without trimming, so " X" and "X" count as
                            ' different codes.
                            Dim arrElemAgg As String() = elementiAggiunti.Split(",")
                            For Each cliL As String In arrElemAgg
                                ' Empty entries, such as those from a trailing comma, are skipped.
                                ' Unlike filtered codes, additions are never checked against the
                                ' exclusions.
                                If cliL <> "" AndAlso Not MTN.Contains(cliL) Then
                                    MTN.Add(cliL)
                                End If
                            Next
                        End If
                        ' CondizioniPresenti is False only when at least one filter ran for this
                        ' list. PresenzaFiltri is only ever set to True here and never reset, so
                        ' the caller must set its starting value. After the call it is True if any
                        ' list had a filter.
                        If Not CondizioniPresenti Then PresenzaFiltri = True
                    End If
                Next
            End If

            ' Assigning to the function name sets the return value. The same ArrayList built above
            ' is returned, in first-found order.
            CalcolaArrayElementiDaListe = MTN

        Catch ex As Exception
            ' The exception is logged together with Login.Utente. Codes already gathered,
            ' including those from lists that finished successfully, are discarded.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
End Class
