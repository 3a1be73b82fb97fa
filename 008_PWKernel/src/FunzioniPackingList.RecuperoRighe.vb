' Reads packing-list rows from the dt_pklist_rows table in several ways: by DDT row and DDT type,
' by packing-list header, or by DDT. It can also group a header's rows by pallet range and package
' range, resolve the reference code and description for a row, and insert a row inside a
' transaction the method owns. Most public operations are overload chains. The outer overload
' opens its own connection from Login.DBAziendaString, the middle one passes Nothing as the
' transaction, and the worker builds the SQL, fills a DataTable and maps each row through
' RiempiStrutturaRigaPackingList. Errors are logged with Utility.LogRecord and never rethrown:
' functions return Nothing or -1, and subs leave their ByRef outputs as they were.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Web

Partial Public Class FunzioniPackingList

    ''' <summary>
    ''' Finds the packing-list row linked to a given DDT row of a given DDT type, using the caller's
    ''' connection and, when supplied, its transaction. The key and the enum are concatenated
    ''' straight into the SQL. Returns Nothing when no row matches or when an error occurs.
    ''' </summary>
    Public Function RecuperaRigaPackingListDaKRigaDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KRigaDDT As Integer, ByVal TipoDDT As TelnoVan.TelnoVan.TipoDDT) As RigaPackingList
        Try
            Dim CmdSQL As String = "SELECT * FROM dt_pklist_rows WHERE "
            CmdSQL = CmdSQL & " CHIAVERIGADDT=" & KRigaDDT
            CmdSQL = CmdSQL & " AND TIPODDT=" & TipoDDT

            Dim MyCMD As OdbcCommand = Nothing
            ' An OdbcCommand on a connection with a pending local transaction must carry that
            ' transaction or it fails to execute, so the transaction is attached whenever one is
            ' passed.
            If DBdataTran Is Nothing Then
                MyCMD = New OdbcCommand(CmdSQL, DBdata)
            Else
                MyCMD = New OdbcCommand(CmdSQL, DBdata, DBdataTran)
            End If
            Dim Dataadapter As New OdbcDataAdapter(MyCMD)

            Dim DataTable As New DataTable
            ' Fill leaves the connection in the state it found it, so an open caller connection
            ' stays open for later calls.
            Dataadapter.Fill(DataTable)

            Dim Riga As RigaPackingList = Nothing
            Dim enumeratore As System.Collections.IEnumerator

            enumeratore = DataTable.Rows.GetEnumerator()

            ' Each matching row overwrites Riga, so with several matches the last one read is
            ' returned; with none, Riga stays Nothing.
            While enumeratore.MoveNext()
                Riga = RiempiStrutturaRigaPackingList(enumeratore)
            End While

            Return Riga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Convenience overload that owns its connection and uses no transaction; returns the worker's
    ''' list, or Nothing if opening the connection or the query fails.
    ''' </summary>
    Public Function RecuperaRighePackingList(ByVal ChiaveTestata As Integer, Optional ByVal FiltroProdotto As String = "") As ArrayList
        Dim DbData As New OdbcConnection
        Try
            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()

            Dim righe As ArrayList = RecuperaRighePackingList(DbData, Nothing, ChiaveTestata, FiltroProdotto)

            DbData.Close()

            Return righe
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' State 0 is ConnectionState.Closed, so this closes the connection only when an
            ' exception skipped the explicit Close above.
            If DbData.State <> 0 Then DbData.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection but no pending transaction on it.
    ''' </summary>
    Public Function RecuperaRighePackingList(ByRef DBdata As OdbcConnection, ByVal ChiaveTestata As Integer, Optional ByVal FiltroProdotto As String = "") As ArrayList
        Try
            Return RecuperaRighePackingList(DBdata, Nothing, ChiaveTestata, FiltroProdotto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Worker that returns every row of the packing-list header ChiaveTestata, ordered by starting
    ''' pallet number and then starting package number. The result is an empty list when the header
    ''' has no rows, but Nothing on error, so callers must test for Nothing before using Count.
    ''' </summary>
    Public Function RecuperaRighePackingList(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTestata As Integer, Optional ByVal FiltroProdotto As String = "") As ArrayList
        Try
            Dim ret As New ArrayList

            Dim CmdSQL As String = "SELECT * FROM dt_pklist_rows WHERE CHIAVEPACKINGLIST=" & ChiaveTestata
            ' The product filter is added only when the value is neither Nothing nor blank after
            ' trimming, so "  " behaves like no filter. When it is added, the value goes through
            ' Utility.ValidateString with StringaDB before being placed between quotes.
            If (FiltroProdotto Is Nothing OrElse FiltroProdotto.Trim = "") = False Then
                CmdSQL = CmdSQL & " AND CODICEPRODOTTO='" & Utility.ValidateString(FiltroProdotto, TelnoVan.TelnoVan.MatchType.StringaDB) & "'"
            End If
            ' For example, header 15 with no filter yields SELECT * FROM dt_pklist_rows WHERE
            ' CHIAVEPACKINGLIST=15 ORDER BY NUMPALLETDA,NUMIMBALLODA.
            CmdSQL &= " ORDER BY NUMPALLETDA,NUMIMBALLODA"

            Dim MyCMD As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                MyCMD = New OdbcCommand(CmdSQL, DBdata)
            Else
                MyCMD = New OdbcCommand(CmdSQL, DBdata, DBdataTran)
            End If
            Dim Dataadapter As New OdbcDataAdapter(MyCMD)

            Dim DataTable As New DataTable
            Dataadapter.Fill(DataTable)

            Dim enumeratore As System.Collections.IEnumerator

            enumeratore = DataTable.Rows.GetEnumerator()

            While enumeratore.MoveNext()
                ret.Add(RiempiStrutturaRigaPackingList(enumeratore))
            End While

            Return ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as RecuperaRighePackingList, but selects rows by the DDT key instead of the
    ''' packing-list header; this overload owns its connection and uses no transaction.
    ''' </summary>
    Public Function RecuperaRighePackingListDaKDDT(ByVal KDDT As Integer, Optional ByVal FiltroProdotto As String = "") As ArrayList
        Dim DbData As New OdbcConnection
        Try
            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()

            Dim righe As ArrayList = RecuperaRighePackingListDaKDDT(DbData, Nothing, KDDT, FiltroProdotto)

            DbData.Close()

            Return righe
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DbData.State <> 0 Then DbData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Delegates with a Nothing transaction, for callers whose connection has no pending
    ''' transaction.
    ''' </summary>
    Public Function RecuperaRighePackingListDaKDDT(ByRef DBdata As OdbcConnection, ByVal KDDT As Integer, Optional ByVal FiltroProdotto As String = "") As ArrayList
        Try
            Return RecuperaRighePackingListDaKDDT(DBdata, Nothing, KDDT, FiltroProdotto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Worker that selects rows whose CHIAVEDDT equals KDDT, with the same optional product filter
    ''' and pallet-then-package ordering as the header-based worker. It returns an empty list when
    ''' nothing matches and Nothing on error.
    ''' </summary>
    Public Function RecuperaRighePackingListDaKDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KDDT As Integer, Optional ByVal FiltroProdotto As String = "") As ArrayList
        Try
            Dim ret As New ArrayList

            Dim CmdSQL As String = "SELECT * FROM dt_pklist_rows WHERE CHIAVEDDT=" & KDDT
            If (FiltroProdotto Is Nothing OrElse FiltroProdotto.Trim = "") = False Then
                CmdSQL = CmdSQL & " AND CODICEPRODOTTO='" & Utility.ValidateString(FiltroProdotto, TelnoVan.TelnoVan.MatchType.StringaDB) & "'"
            End If
            CmdSQL &= " ORDER BY NUMPALLETDA,NUMIMBALLODA"

            Dim MyCMD As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                MyCMD = New OdbcCommand(CmdSQL, DBdata)
            Else
                MyCMD = New OdbcCommand(CmdSQL, DBdata, DBdataTran)
            End If
            Dim Dataadapter As New OdbcDataAdapter(MyCMD)

            Dim DataTable As New DataTable
            Dataadapter.Fill(DataTable)

            Dim enumeratore As System.Collections.IEnumerator

            enumeratore = DataTable.Rows.GetEnumerator()

            While enumeratore.MoveNext()
                ret.Add(RiempiStrutturaRigaPackingList(enumeratore))
            End While

            Return ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection and returns the two-level pallet and package grouping for a header, or
    ''' Nothing on failure.
    ''' </summary>
    Public Function RecuperaHashPalletColliRighePackingList(ByVal ChiaveTestata As Integer) As SortedList
        Dim DbData As New OdbcConnection
        Try
            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()

            Dim righe As SortedList = RecuperaHashPalletColliRighePackingList(DbData, Nothing, ChiaveTestata)

            DbData.Close()

            Return righe
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DbData.State <> 0 Then DbData.Close()
        End Try
    End Function

    Public Function RecuperaHashPalletColliRighePackingList(ByRef DBdata As OdbcConnection, ByVal ChiaveTestata As Integer) As SortedList
        Try
            Return RecuperaHashPalletColliRighePackingList(DBdata, Nothing, ChiaveTestata)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a two-level SortedList from one header's rows. The outer key is
    ''' "NumPalletDa-NumPalletA" without padding, and its value is an inner SortedList. The inner
    ''' key is "NumImballoDa-NumImballoA" with each number padded to three digits, and its value is
    ''' an ArrayList of RigaPackingList. For example, a row on pallets 1 to 2 with packages 5 to 12
    ''' lands under outer "1-2" and inner "005-012".
    ''' </summary>
    Public Function RecuperaHashPalletColliRighePackingList(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTestata As Integer) As SortedList
        Try
            Dim ret As New SortedList
            Dim RigaPallet As SortedList = Nothing

            ' This initial instance is replaced by the mapped row on every loop pass; it matters
            ' only as a placeholder.
            Dim RigaPacking As New RigaPackingList
            Dim CmdSQL As String = "SELECT * FROM dt_pklist_rows WHERE CHIAVEPACKINGLIST=" & ChiaveTestata
            ' The SQL ordering makes each package group's ArrayList fill in NUMIMBALLODA order.
            ' The SortedList keys, being strings, then impose their own ordering on the groups.
            CmdSQL &= " ORDER BY NUMPALLETDA,NUMIMBALLODA"

            Dim MyCMD As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                MyCMD = New OdbcCommand(CmdSQL, DBdata)
            Else
                MyCMD = New OdbcCommand(CmdSQL, DBdata, DBdataTran)
            End If
            Dim Dataadapter As New OdbcDataAdapter(MyCMD)

            Dim DataTable As New DataTable
            Dataadapter.Fill(DataTable)

            Dim enumeratore As System.Collections.IEnumerator

            enumeratore = DataTable.Rows.GetEnumerator()

            While enumeratore.MoveNext()
                RigaPacking = RiempiStrutturaRigaPackingList(enumeratore)
                ' Rows whose mapped Chiave is zero or negative are left out of the grouping
                ' entirely.
                If RigaPacking.Chiave > 0 Then
                    ' Outer keys are unpadded strings, so they sort as text: "10-10" sorts before
                    ' "2-2".
                    If ret.ContainsKey(RigaPacking.NumPalletDa & "-" & RigaPacking.NumPalletA) = True Then
                        ' pallet codice, e' presente in hash
                        RigaPallet = CType(ret.Item(RigaPacking.NumPalletDa & "-" & RigaPacking.NumPalletA), SortedList)
                        ' The padded package key is rebuilt for the lookup, the append and the
                        ' insert, and all three expressions must stay identical or rows would
                        ' split into separate groups. Padding makes text order follow numeric
                        ' order only up to three digits.
                        If RigaPallet.ContainsKey(RigaPacking.NumImballoDa.ToString.PadLeft(3, "0"c) & "-" & RigaPacking.NumImballoA.ToString.PadLeft(3, "0"c)) = True Then
                            ' The indexer returns Object, so this Add is a late-bound call on the
                            ' ArrayList stored for the existing package range.
                            RigaPallet(RigaPacking.NumImballoDa.ToString.PadLeft(3, "0"c) & "-" & RigaPacking.NumImballoA.ToString.PadLeft(3, "0"c)).add(RigaPacking)
                        Else
                            ' First row for this package range on an already known pallet range,
                            ' so a new group list is started.
                            Dim Righepacking As New ArrayList
                            Righepacking.Add(RigaPacking)
                            RigaPallet.Add(RigaPacking.NumImballoDa.ToString.PadLeft(3, "0"c) & "-" & RigaPacking.NumImballoA.ToString.PadLeft(3, "0"c), Righepacking)
                        End If
                    Else
                        ' First row for this pallet range, so the inner SortedList and its first
                        ' package group are created together before being stored.
                        Dim Righepacking As New ArrayList
                        Righepacking.Add(RigaPacking)
                        RigaPallet = New SortedList
                        RigaPallet.Add(RigaPacking.NumImballoDa.ToString.PadLeft(3, "0"c) & "-" & RigaPacking.NumImballoA.ToString.PadLeft(3, "0"c), Righepacking)
                        ret.Add(RigaPacking.NumPalletDa & "-" & RigaPacking.NumPalletA, RigaPallet)
                    End If
                End If
            End While

            Return ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection and uses no transaction. CodiceRef and DescRef are written only when a
    ''' reference is found, so callers should initialise them; on any error they keep their incoming
    ''' values.
    ''' </summary>
    Public Sub CalcolaRefRigasuPkList(ByVal KRigaPklist As Integer, ByRef CodiceRef As String, ByRef DescRef As String)
        Dim Db As New OdbcConnection
        Try
            Db.ConnectionString = Login.DBAziendaString
            Db.Open()

            CalcolaRefRigasuPkList(Db, KRigaPklist, CodiceRef, DescRef)

            Db.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Db.State <> 0 Then Db.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Delegates with a Nothing transaction for callers holding only an open connection.
    ''' </summary>
    Public Sub CalcolaRefRigasuPkList(ByRef DBdata As OdbcConnection, ByVal KRigaPklist As Integer, ByRef CodiceRef As String, ByRef DescRef As String)
        Try
            CalcolaRefRigasuPkList(DBdata, Nothing, KRigaPklist, CodiceRef, DescRef)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Loads the packing-list row by its key and resolves its reference. A missing row, with Chiave
    ''' of zero or less, raises an exception that is logged here, leaving the outputs untouched.
    ''' </summary>
    Public Sub CalcolaRefRigasuPkList(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KRigaPklist As Integer, ByRef CodiceRef As String, ByRef DescRef As String)
        Try
            Dim RigaPackingList As RigaPackingList = RecuperaRigaPackingList(DBdata, DBdataTran, KRigaPklist)
            If RigaPackingList.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaPackingList_" & KRigaPklist)

            CalcolaRefRigasuPkList(DBdata, DBdataTran, RigaPackingList, CodiceRef, DescRef)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Picks the reference source in a fixed priority: DDT row key, then DDT key, then allocation
    ''' row key, then allocation key. Only the first branch whose key is positive runs, even if it
    ''' finds nothing. For example, ChiaveRigaDDT 0 and ChiaveDDT 40 take the DDT branch, and any
    ''' allocation keys are then ignored.
    ''' </summary>
    Public Sub CalcolaRefRigasuPkList(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ObjRigaPklist As RigaPackingList, ByRef CodiceRef As String, ByRef DescRef As String)
        Try
            Dim FOV As New FunzioniOrdiniVendita(Login)
            Dim FAV As New FunzioniAllestimentiVendita(Login)
            Dim FDV As New FunzioniDDTVendita(Login)

            ' Direct case: the packing row points at a specific DDT row, whose reference is read
            ' through FunzioniDDTVendita.
            If ObjRigaPklist.ChiaveRigaDDT > 0 Then
                Dim RifRiga As FunzioniDDTVendita.ReferenzaRiga = FDV.RecuperaReferenzaRiga(DBdata, DBdataTran, ObjRigaPklist.ChiaveRigaDDT)

                If RifRiga.Chiave > 0 Then
                    CodiceRef = RifRiga.CodiceReferenza
                    DescRef = RifRiga.DescrizioneReferenza
                End If

            ElseIf ObjRigaPklist.ChiaveDDT > 0 Then
                ' The DDT's rows are fetched filtered on this row's product code, and the first
                ' one is used. If the list is empty, indexing element 0 raises an exception, which
                ' the Catch below logs, and the outputs stay unchanged.
                Dim ReferenzeRimaste As ArrayList = FDV.RecuperaRigheDDTVendita(DBdata, DBdataTran, ObjRigaPklist.ChiaveDDT, ObjRigaPklist.CodiceProdotto, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", 0, "")
                ' ReferenzeRimaste is an untyped ArrayList, so .chiave is resolved late-bound on
                ' its first element.
                Dim RifRiga As FunzioniDDTVendita.ReferenzaRiga = FDV.RecuperaReferenzaRiga(DBdata, DBdataTran, ReferenzeRimaste(0).chiave)
                If RifRiga.Chiave > 0 Then
                    CodiceRef = RifRiga.CodiceReferenza
                    DescRef = RifRiga.DescrizioneReferenza
                End If

            ElseIf ObjRigaPklist.ChiaveRigaAllestimento > 0 Then
                Dim RigaAllest As FunzioniAllestimentiVendita.RigaAllestimento = FAV.RecuperaRigaAllestimentoVendita(DBdata, DBdataTran, ObjRigaPklist.ChiaveRigaAllestimento, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                ' The reference lives on the sales-order row, so both a loaded allocation row and
                ' a positive link to an order row are required.
                If RigaAllest.Chiave > 0 AndAlso RigaAllest.ChiaveRigaOrdine > 0 Then
                    Dim RifRiga As FunzioniOrdiniVendita.ReferenzaRiga = FOV.RecuperaReferenzaRiga(DBdata, DBdataTran, RigaAllest.ChiaveRigaOrdine)
                    If RifRiga.Chiave > 0 Then
                        CodiceRef = RifRiga.CodiceReferenza
                        DescRef = RifRiga.DescrizioneReferenza
                    End If
                End If

            ElseIf ObjRigaPklist.ChiaveAllestimento > 0 Then
                ' The whole allocation is loaded, and the row for this product is searched for
                ' among its rows.
                Dim RigheAllest As ArrayList = FAV.RecuperaRigheAllestimentoVendita(DBdata, DBdataTran, ObjRigaPklist.ChiaveAllestimento, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, 0, "", False)

                If RigheAllest IsNot Nothing AndAlso RigheAllest.Count > 0 Then
                    For Each rigaall As FunzioniAllestimentiVendita.RigaAllestimento In RigheAllest
                        ' Both codes are trimmed so padding differences do not prevent a match.
                        ' The first matching allocation row ends the search even when its order
                        ' row yields no reference.
                        If Trim(rigaall.Prodotto) = Trim(ObjRigaPklist.CodiceProdotto) Then
                            Dim RifRiga As FunzioniOrdiniVendita.ReferenzaRiga = FOV.RecuperaReferenzaRiga(DBdata, DBdataTran, rigaall.ChiaveRigaOrdine)
                            If RifRiga.Chiave > 0 Then
                                CodiceRef = RifRiga.CodiceReferenza
                                DescRef = RifRiga.DescrizioneReferenza
                            End If
                            Exit For
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
 
    ''' <summary>
    ''' Inserts one packing-list row inside a transaction this method opens, commits and closes. It
    ''' returns the worker's positive result on success and -1 on any failure, with the work rolled
    ''' back.
    ''' </summary>
    Public Function InserisciRigaPackingList(ByVal ChiaveTestata As Integer, _
                                             ByVal ChiaveAllestimento As Integer, _
                                             ByVal ChiaveRigaAllestimento As Integer, _
                                             ByVal TipoDDT As TipoDDT, _
                                             ByVal ChiaveDDT As Integer, _
                                             ByVal ChiaveRigaDDT As Integer, _
                                             ByVal CodiceProdotto As String, _
                                             ByVal TipoRiga As TipoRigaCicloAttivo, _
                                             ByVal QuantitaOrigine As Decimal, _
                                             ByVal NumPalletDa As Integer, _
                                             ByVal NumPalletA As Integer, _
                                             ByVal TipoPallet As String, _
                                             ByVal ChiaveImballoProd As Integer, _
                                             ByVal GruppoImballo As String, _
                                             ByVal ComponenteImballo As String, _
                                             ByVal CapacitaImballo As Decimal, _
                                             ByVal NumImballoDa As Integer, _
                                             ByVal NumImballoA As Integer, _
                                             ByVal QuantitaAssociata As Decimal, _
                                             ByVal UMPeso As String, _
                                             ByVal PesoNetto As Decimal, _
                                             ByVal PesoLordo As Decimal, _
                                             ByVal DimLunImballo As Decimal, _
                                             ByVal DimLarImballo As Decimal, _
                                             ByVal DimAltImballo As Decimal, _
                                             ByVal DimensioniImballo As String, _
                                             ByVal VolumeImballo As Decimal, _
                                             ByVal DimLunPallet As Decimal, _
                                             ByVal DimLarPallet As Decimal, _
                                             ByVal DimAltPallet As Decimal, _
                                             ByVal DimensioniPallet As String, _
                                             ByVal VolumePallet As Decimal, _
                                             ByVal AggiornaTestata As Boolean, _
                                             ByVal DescProdotto As String, _
                                             ByVal PesoPallet As Decimal, _
                                             ByVal CodIndiCons As Integer) As Integer

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            ' Arguments are passed positionally in the same order as the worker overload's
            ' parameters. Many of them share types such as Integer and Decimal, so a reordering on
            ' either side would still compile and silently store values in the wrong columns.
            Dim Ris As Integer = InserisciRigaPackingList(DBdata, DBdataTran, ChiaveTestata, ChiaveAllestimento, ChiaveRigaAllestimento, TipoDDT, ChiaveDDT, ChiaveRigaDDT, CodiceProdotto, TipoRiga, QuantitaOrigine, NumPalletDa, NumPalletA, TipoPallet, ChiaveImballoProd, GruppoImballo, ComponenteImballo, CapacitaImballo, NumImballoDa, NumImballoA, QuantitaAssociata, UMPeso, PesoNetto, PesoLordo, DimLunImballo, DimLarImballo, DimAltImballo, DimensioniImballo, VolumeImballo, DimLunPallet, DimLarPallet, DimAltPallet, DimensioniPallet, VolumePallet, AggiornaTestata, DescProdotto, PesoPallet, CodIndiCons)

            ' A result of zero or less counts as failure; throwing here routes control to the
            ' Catch so the transaction is rolled back rather than committed.
            If Ris <= 0 Then Throw New Exception("er_InserisciRigaPackingList")

            DBdataTran.Commit()

            DBdata.Close()

            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The transaction is Nothing when Open or BeginTransaction failed, so rollback is
            ' attempted only after it was actually started.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return -1
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function
End Class
