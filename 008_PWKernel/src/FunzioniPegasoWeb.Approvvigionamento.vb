' Works out how much of one order line's received or paid-in quantity counts as delivered for one
' commitment line, by spreading each order line's receipts across every linked request in a fixed
' order. It also builds the list of supply links for a commitment line and exposes the quantities
' and flags of an availability movement. CalcolaQtaConsegnata first reads the order line's
' received quantity. It then keeps querying dt_rich and dt_rich_leg to collect every type 'V'
' request reachable through shared order lines, recording each order line once as a Carico. The
' collected InfoRichiesta entries are sorted by request and order key and drain the Carico
' quantities in that order, and the amount given to the matching entry is copied into
' QtaConsegnata. Every query runs on the caller's connection and transaction and keeps only rows
' whose company matches the login or is empty and whose status is empty.
Imports System.Data.Odbc
Imports TelnoVan.Extensions

Partial Public Class FunzioniPegasoWeb

#Region "Disponibilità - Libera e A magazzino"
    Partial Public Class CalcoloDisponibilita

#Region "Approvvigionamento"
        Partial Public Class Approvvigionamento

            ''' <summary>
            ''' Sets QtaConsegnata only at the final match. It leaves it unchanged when TipoOrdine
            ''' matches no case, nothing was received, no request is linked, or no entry matches. It
            ''' throws when the order line row is missing or its quantity is NULL.
            ''' </summary>
            Private Sub CalcolaQtaConsegnata(Login As TelnoVan.TelnoVan.StrutturaLogin, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction _
                                             , ChiaveImpegno As Integer, ChiaveRigaImpegno As Integer)

                Dim sql As String = ""
                ' Only these three order types produce a query. The dt_ordprz case filters on
                ' ChiaveRiga alone, with no header key.
                Select Case TipoOrdine
                    Case TelnoVan.TelnoVan.TipoOrdine.ORDINE_ACQUISTO
                        sql = "SELECT QUANTITARICEVUTA FROM dt_ordacq_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND CHIAVEORDINE = " & ChiaveTestata & " AND CHIAVE = " & ChiaveRiga
                    Case TelnoVan.TelnoVan.TipoOrdine.ORDINE_TERZISTA
                        sql = "SELECT QUANTITARICEVUTA FROM dt_ordter_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND CHIAVEORDINE = " & ChiaveTestata & " AND CHIAVE = " & ChiaveRiga
                    Case TelnoVan.TelnoVan.TipoOrdine.ODP
                        sql = "SELECT QUANTITAVERSATA FROM dt_ordprz WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND CHIAVE = " & ChiaveRiga
                End Select

                ' When TipoOrdine matches none of the cases, sql keeps its initial value and the
                ' method returns before touching the database.
                If sql.IsEmpty Then Exit Sub

                Dim QtaRicevuta As Decimal = 0
                Dim comm As New OdbcCommand(sql, DBData, DBDataTran)
                ' ODBC binds '?' placeholders by position, so the parameter name does not matter.
                ' A missing company becomes an empty string.
                comm.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
                Dim o As Object = comm.ExecuteScalar
                ' No row, or a NULL quantity, is raised as an error whose message carries the
                ' query text.
                If o Is Nothing OrElse o Is DBNull.Value Then Throw New Exception("er_CalcolaQtaConsegnata " & sql)

                QtaRicevuta = o
                ' With nothing received there is nothing to distribute, so QtaConsegnata keeps its
                ' previous value.
                If QtaRicevuta = 0 Then Exit Sub

                ' dictCarichi holds one Carico per order line key, written as type_order_row (for
                ' example 'A_12_3'), with the quantity still to distribute. listInfoRichieste
                ' holds one entry per request-to-order-line link row read.
                Dim dictCarichi As New Dictionary(Of String, Carico)
                Dim listInfoRichieste As New List(Of InfoRichiesta)

                ' leggere tutte le richieste collegate, calcolare le qta associate, calcolare le qta residue
                sql = _
                    "SELECT dr.CHIAVE, dr.CHIAVEORDINE AS CHIAVEIMPEGNO, dr.CHIAVERIGAORDINE AS CHIAVERIGAIMPEGNO, dr.QUANTITA AS QUANTITAIMPEGNO, drl.TIPOORDINE, drl.CHIAVEORDINE, drl.CHIAVERIGAORDINE, drl.COMPETENZA, doar.QUANTITARICEVUTA AS OA, dotr.QUANTITARICEVUTA AS OT, dop.QUANTITAVERSATA AS OP " & _
                    "FROM dt_rich dr " & _
                    "INNER JOIN dt_rich_leg drl ON dr.CHIAVE = drl.CHIAVERICHIESTA " & _
                    "LEFT JOIN dt_ordacq_rows doar ON doar.CHIAVEORDINE = drl.CHIAVEORDINE AND doar.CHIAVE = drl.CHIAVERIGAORDINE AND drl.TIPOORDINE  = 'A' " & _
                    "LEFT JOIN dt_ordter_rows dotr ON dotr.CHIAVEORDINE = drl.CHIAVEORDINE AND dotr.CHIAVE = drl.CHIAVERIGAORDINE AND drl.TIPOORDINE  = 'C' " & _
                    "LEFT JOIN dt_ordprz      dop  ON                                           dop.CHIAVE = drl.CHIAVERIGAORDINE AND drl.TIPOORDINE  = 'P' " & _
                    "WHERE (dr.DITTA IS NULL OR dr.DITTA = '' OR dr.DITTA = ?) AND (dr.STATO IS NULL OR dr.STATO = '') " & _
                    "AND (drl.DITTA IS NULL OR drl.DITTA = '' OR drl.DITTA = ?) AND (drl.STATO IS NULL OR drl.STATO = '') " & _
                    "AND dr.TIPORICHIESTA = 'V' " & _
                    "AND dr.CHIAVE IN (" & _
                    "   SELECT CHIAVERICHIESTA FROM dt_rich_leg" & _
                    "   WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')" & _
                    "   AND TIPOORDINE = ? AND CHIAVEORDINE = " & ChiaveTestata & " AND CHIAVERIGAORDINE = " & ChiaveRiga & " " & _
                    ")"

                ' Parameters follow the order of the '?' marks: the two DITTA filters of the outer
                ' query, the subquery's DITTA, then Tipo for this order line.
                comm = New OdbcCommand(sql, DBData, DBDataTran)
                comm.Parameters.AddWithValue("@DITTA1", If(Login.Azienda, ""))
                comm.Parameters.AddWithValue("@DITTA2", If(Login.Azienda, ""))
                comm.Parameters.AddWithValue("@DITTA3", If(Login.Azienda, ""))
                comm.Parameters.AddWithValue("@TIPOORDINE", If(Tipo, ""))
                Dim da As New OdbcDataAdapter(comm)
                Dim dt As New DataTable
                da.Fill(dt)

                ' The first row seen for an order line fixes its Carico quantity. Later rows with
                ' the same key come from the same joined order row, so they carry the same
                ' received quantity and are skipped.
                For Each r As DataRow In dt.Rows
                    Dim info As New InfoRichiesta(r)
                    listInfoRichieste.Add(info)

                    Dim c As New Carico(info.TipoOrdine, info.ChiaveOrdine, info.ChiaveRigaOrdine, info.QuantitaRicevuta)
                    If Not dictCarichi.ContainsKey(c.Key) Then
                        dictCarichi.Add(c.Key, c)
                    End If
                Next

                ' With no linked request, no allocation can reach this order line.
                If listInfoRichieste.Count = 0 Then Exit Sub

                Dim KeysOrdiniAltreRichieste As New HashSet(Of String)
                Dim comparisonList As New HashSet(Of String)

                ' Each pass takes the order lines, other than this one, that are linked to the
                ' requests found so far and drops those already queried. It then fetches their
                ' requests, and it stops when a pass leaves no new order line. comparisonList only
                ' grows, so the set of keys still to query shrinks towards empty.
                Do
                    ' keys carichi in altre richieste
                    KeysOrdiniAltreRichieste = New HashSet(Of String)( _
                        From t As InfoRichiesta In listInfoRichieste _
                        Where Not (t.TipoOrdine = Tipo AndAlso t.ChiaveOrdine = ChiaveTestata AndAlso t.ChiaveRigaOrdine = ChiaveRiga) _
                        Select t.TipoOrdine & "_" & t.ChiaveOrdine & "_" & t.ChiaveRigaOrdine)

                    ' escludere i carichi già processati
                    If comparisonList IsNot Nothing AndAlso comparisonList.Count > 0 Then KeysOrdiniAltreRichieste.RemoveWhere(Function(f) comparisonList.Contains(f))

                    ' An empty set means every reachable order line has been queried, and the
                    ' condition below then ends the loop.
                    If KeysOrdiniAltreRichieste IsNot Nothing AndAlso KeysOrdiniAltreRichieste.Count > 0 Then
                        ' Each key such as 'C_40_2' is split on '_'. Parts 1 (40) and 2 (2) go
                        ' into the SQL text as numbers, while part 0 ('C') is bound as a '?'
                        ' parameter.
                        sql = _
                            "SELECT dr.CHIAVE, dr.CHIAVEORDINE AS CHIAVEIMPEGNO, dr.CHIAVERIGAORDINE AS CHIAVERIGAIMPEGNO, dr.QUANTITA AS QUANTITAIMPEGNO, drl.TIPOORDINE, drl.CHIAVEORDINE, drl.CHIAVERIGAORDINE, drl.COMPETENZA, doar.QUANTITARICEVUTA AS OA, dotr.QUANTITARICEVUTA AS OT, dop.QUANTITAVERSATA AS OP " & _
                            "FROM dt_rich dr " & _
                            "INNER JOIN dt_rich_leg drl ON dr.CHIAVE = drl.CHIAVERICHIESTA " & _
                            "LEFT JOIN dt_ordacq_rows doar ON doar.CHIAVEORDINE = drl.CHIAVEORDINE AND doar.CHIAVE = drl.CHIAVERIGAORDINE AND drl.TIPOORDINE  = 'A' " & _
                            "LEFT JOIN dt_ordter_rows dotr ON dotr.CHIAVEORDINE = drl.CHIAVEORDINE AND dotr.CHIAVE = drl.CHIAVERIGAORDINE AND drl.TIPOORDINE  = 'C' " & _
                            "LEFT JOIN dt_ordprz      dop  ON                                           dop.CHIAVE = drl.CHIAVERIGAORDINE AND drl.TIPOORDINE  = 'P' " & _
                            "WHERE (dr.DITTA IS NULL OR dr.DITTA = '' OR dr.DITTA = ?) AND (dr.STATO IS NULL OR dr.STATO = '') " & _
                            "AND (drl.DITTA IS NULL OR drl.DITTA = '' OR drl.DITTA = ?) AND (drl.STATO IS NULL OR drl.STATO = '') " & _
                            "AND dr.TIPORICHIESTA = 'V' " & _
                            "AND dr.CHIAVE IN (" & _
                            "   SELECT CHIAVERICHIESTA FROM dt_rich_leg" & _
                            "   WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')" & _
                            "   AND (" & KeysOrdiniAltreRichieste.Select(Function(f) "TIPOORDINE = ? AND CHIAVEORDINE = " & f.Split("_")(1) & " AND CHIAVERIGAORDINE = " & f.Split("_")(2)).Concat(" OR ") & _
                            "   ) )"

                        comm = New OdbcCommand(sql, DBData, DBDataTran)
                        comm.Parameters.AddWithValue("@DITTA1", If(Login.Azienda, ""))
                        comm.Parameters.AddWithValue("@DITTA2", If(Login.Azienda, ""))
                        comm.Parameters.AddWithValue("@DITTA3", If(Login.Azienda, ""))
                        ' The type parameters are added by enumerating the same unchanged set that
                        ' built the SQL text. Each '?' therefore receives the type of its own key,
                        ' after the three DITTA values.
                        Dim indiceParametro As Integer = 0
                        For Each f As String In KeysOrdiniAltreRichieste
                            indiceParametro += 1
                            comm.Parameters.AddWithValue("@TIPOORDINE" & indiceParametro, f.Split("_")(0))
                        Next
                        da = New OdbcDataAdapter(comm)
                        dt = New DataTable

                        da.Fill(dt)

                        ' Entries are appended to listInfoRichieste without checking what is
                        ' already there. A Carico is added only for a key not yet in dictCarichi.
                        For Each r As DataRow In dt.Rows
                            Dim info As New InfoRichiesta(r)
                            listInfoRichieste.Add(info)

                            Dim c As New Carico(info.TipoOrdine, info.ChiaveOrdine, info.ChiaveRigaOrdine, info.QuantitaRicevuta)
                            If Not dictCarichi.ContainsKey(c.Key) Then
                                dictCarichi.Add(c.Key, c)
                            End If
                        Next

                        ' Holds every key queried so far, and the next pass removes all of these
                        ' keys.
                        comparisonList.UnionWith(KeysOrdiniAltreRichieste)
                    End If

                Loop While KeysOrdiniAltreRichieste IsNot Nothing AndAlso KeysOrdiniAltreRichieste.Count > 0

                ' in cascata calcolare le qta residue
                listInfoRichieste.Sort(
                    Function(x, y)
                        ' Sorts by ChiaveRichiesta, then TipoOrdine, ChiaveOrdine and
                        ' ChiaveRigaOrdine, so lower request keys draw from each Carico first.
                        Return x.CompareTo(y)
                    End Function
                )

                ' The cascade gives each link, in sorted order, what it can still take from its
                ' order line's remaining quantity. Later links on the same order line get only
                ' what is left.
                For Each info As InfoRichiesta In listInfoRichieste
                    Dim c As Carico = Nothing

                    If dictCarichi.ContainsKey(info.KeyCarico) Then
                        c = dictCarichi(info.KeyCarico)
                    End If

                    ' A missing Carico means its order line was already emptied and removed, so
                    ' this link gets nothing.
                    If c Is Nothing Then
                        Continue For
                    End If

                    ' Takes the smallest of three values: the commitment quantity minus what this
                    ' entry already has, the Carico's remainder, and COMPETENZA. Example:
                    ' QuantitaImpegno 10, Carico 7 and Competenza 5 give 5, leaving 2. A next link
                    ' with Competenza 4 then gets 2 and empties the Carico.
                    Dim QtaDaAssociare As Decimal = {info.QuantitaImpegno - info.QtaAssociata, c.Quantita, info.Competenza}.Min

                    info.QtaAssociata += QtaDaAssociare
                    c.Quantita -= QtaDaAssociare

                    ' Removing an emptied Carico makes later links on the same key skip at the
                    ' lookup above.
                    If c.Quantita = 0 Then dictCarichi.Remove(info.KeyCarico)
                Next

                ' Picks the entry linking this commitment line to this order line. If it appears
                ' more than once, FirstOrDefault takes the first in sorted order.
                Dim o1 As InfoRichiesta = listInfoRichieste.Where(
                    Function(t)
                        Return t.ChiaveImpegno = ChiaveImpegno AndAlso t.ChiaveRigaImpegno = ChiaveRigaImpegno AndAlso t.TipoOrdine = Tipo AndAlso t.ChiaveOrdine = ChiaveTestata AndAlso t.ChiaveRigaOrdine = ChiaveRiga
                    End Function
                ).FirstOrDefault

                ' Without such an entry, QtaConsegnata keeps its previous value.
                If o1 IsNot Nothing Then
                    QtaConsegnata = o1.QtaAssociata
                End If
            End Sub

            ''' <summary>
            ''' Holds one row of the request/link join: the request's commitment line and quantity,
            ''' one linked order line with its COMPETENZA, and that order line's received quantity.
            ''' </summary>
            Private Class InfoRichiesta
                Implements IComparable(Of InfoRichiesta)

                Public ChiaveRichiesta As Integer
                Public ChiaveImpegno As Integer
                Public ChiaveRigaImpegno As Integer
                Public QuantitaImpegno As Decimal
                Public TipoOrdine As String
                Public ChiaveOrdine As Integer
                Public ChiaveRigaOrdine As Integer
                Public Competenza As Decimal

                ''' <summary>
                ''' Each LEFT JOIN also requires the matching TIPOORDINE, so at most the column for
                ''' this link's own type can be non-NULL.
                ''' </summary>
                Private Qta_OA As Decimal?
                Private Qta_OT As Decimal?
                Private Qta_OP As Decimal?
                ''' <summary>
                ''' Running total given to this link during the cascade. It starts at zero and grows
                ''' by each share.
                ''' </summary>
                Public QtaAssociata As Decimal

                Public ReadOnly Property QuantitaRicevuta As Decimal
                    Get
                        ' A type other than A, C or P falls through to return Nothing, which is 0
                        ' for a Decimal. A NULL joined quantity also reads as 0 through
                        ' GetValueOrDefault.
                        Select Case TipoOrdine
                            Case "A" : Return Qta_OA.GetValueOrDefault()
                            Case "C" : Return Qta_OT.GetValueOrDefault()
                            Case "P" : Return Qta_OP.GetValueOrDefault()
                        End Select

                        Return Nothing
                    End Get
                End Property

                ''' <summary>
                ''' Uses the same format as Carico.Key and the keys built while gathering, so the
                ''' lookup in dictCarichi finds this link's order line.
                ''' </summary>
                Public ReadOnly Property KeyCarico As String
                    Get
                        Return TipoOrdine & "_" & ChiaveOrdine & "_" & ChiaveRigaOrdine
                    End Get
                End Property

                ''' <summary>
                ''' Each column is read by the alias used in both gathering queries, so both result
                ''' shapes feed this constructor.
                ''' </summary>
                Public Sub New(Riga As DataRow)
                    ChiaveRichiesta = Riga("CHIAVE")
                    ChiaveImpegno = Riga("CHIAVEIMPEGNO")
                    ChiaveRigaImpegno = Riga("CHIAVERIGAIMPEGNO")
                    QuantitaImpegno = Riga("QUANTITAIMPEGNO")
                    TipoOrdine = Riga("TIPOORDINE")
                    ChiaveOrdine = Riga("CHIAVEORDINE")
                    ChiaveRigaOrdine = Riga("CHIAVERIGAORDINE")
                    Competenza = Riga("COMPETENZA")

                    ' A DBNull column becomes a null Decimal? instead of being converted as a
                    ' number.
                    Qta_OA = If(Riga.Item("OA") Is DBNull.Value, Nothing, Riga.Item("OA"))
                    Qta_OT = If(Riga.Item("OT") Is DBNull.Value, Nothing, Riga.Item("OT"))
                    Qta_OP = If(Riga.Item("OP") Is DBNull.Value, Nothing, Riga.Item("OP"))
                    QtaAssociata = 0
                End Sub

                ''' <summary>
                ''' Compares keys in order: ChiaveRichiesta, TipoOrdine as a string, ChiaveOrdine,
                ''' then ChiaveRigaOrdine. It returns 0 only when all four match. For example,
                ''' (5,'A',12,3) sorts before (5,'C',1,1) because 'A' &lt; 'C'.
                ''' </summary>
                Public Function CompareTo(other As InfoRichiesta) As Integer Implements IComparable(Of InfoRichiesta).CompareTo
                    If (ChiaveRichiesta = other.ChiaveRichiesta AndAlso TipoOrdine = other.TipoOrdine AndAlso ChiaveOrdine = other.ChiaveOrdine AndAlso ChiaveRigaOrdine = other.ChiaveRigaOrdine) Then Return 0

                    If (ChiaveRichiesta < other.ChiaveRichiesta) OrElse
                        ((ChiaveRichiesta = other.ChiaveRichiesta) AndAlso TipoOrdine < other.TipoOrdine) OrElse
                        ((ChiaveRichiesta = other.ChiaveRichiesta) AndAlso TipoOrdine = other.TipoOrdine AndAlso ChiaveOrdine < other.ChiaveOrdine) OrElse
                        ((ChiaveRichiesta = other.ChiaveRichiesta) AndAlso TipoOrdine = other.TipoOrdine AndAlso ChiaveOrdine = other.ChiaveOrdine AndAlso ChiaveRigaOrdine < other.ChiaveRigaOrdine) Then

                        Return -1
                    End If

                    Return 1
                End Function
            End Class

            ''' <summary>
            ''' Holds the still-undistributed received quantity of one order line. The cascade
            ''' decrements it until it reaches zero.
            ''' </summary>
            Private Class Carico
                Public TipoOrdine As String
                Public ChiaveOrdine As Integer
                Public ChiaveRigaOrdine As Integer
                Public Quantita As Decimal

                Public ReadOnly Property Key As String
                    Get
                        Return TipoOrdine & "_" & ChiaveOrdine & "_" & ChiaveRigaOrdine
                    End Get
                End Property

                Public Sub New(TipoOrdine As String, ChiaveOrdine As Integer, ChiaveRigaOrdine As Integer, Quantita As Decimal)
                    Me.TipoOrdine = TipoOrdine
                    Me.ChiaveOrdine = ChiaveOrdine
                    Me.ChiaveRigaOrdine = ChiaveRigaOrdine
                    Me.Quantita = Quantita
                End Sub
            End Class
        End Class

        ''' <summary>
        ''' Builds one Approvvigionamento per dt_rich_leg link belonging to a type 'V' request that
        ''' points to the given commitment line, in the order the rows come back.
        ''' </summary>
        Public Class ListaApprovvigionamenti
            Inherits List(Of Approvvigionamento)

            Public Sub New(Login As TelnoVan.TelnoVan.StrutturaLogin, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ChiaveImpegno As Integer, ChiaveRigaImpegno As Integer)
                Dim sql As String = _
                    "SELECT TIPOORDINE, CHIAVEORDINE, CHIAVERIGAORDINE, COMPETENZA FROM dt_rich_leg " & _
                    "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') " & _
                    "AND CHIAVERICHIESTA IN (" & _
                    "   SELECT CHIAVE FROM dt_rich" & _
                    "   WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')" & _
                    "   AND TIPORICHIESTA = 'V' AND CHIAVEORDINE = " & ChiaveImpegno & " AND CHIAVERIGAORDINE = " & ChiaveRigaImpegno & " " & _
                    ")"

                Dim comm As New OdbcCommand(sql, DBData, DBDataTran)
                comm.Parameters.AddWithValue("@DITTA1", If(Login.Azienda, ""))
                comm.Parameters.AddWithValue("@DITTA2", If(Login.Azienda, ""))
                Dim da As New OdbcDataAdapter(comm)
                Dim dt As New DataTable

                da.Fill(dt)

                ' Each link passes its order type, order keys and COMPETENZA, together with the
                ' commitment keys and the caller's connection and transaction.
                For Each r As DataRow In dt.Rows
                    Me.Add(New Approvvigionamento(Login, DBData, DBDataTran, r("TIPOORDINE"), r("CHIAVEORDINE"), r("CHIAVERIGAORDINE"), r("COMPETENZA"), ChiaveImpegno, ChiaveRigaImpegno))
                Next
            End Sub
        End Class
#End Region

        Partial Public Class MovimentoDisponibilita

            Private _Data As Integer
            Private _Tipo As String
            Private _ChiaveTestataRif As Integer
            Private _ChiaveRigaRif As Integer
            Private _AbsQuantita As Decimal
            Private _DataArrivoMerce As Integer
            Private _DisponibileAMagazzino As Boolean

            ''' <summary>
            ''' Data, Tipo, the reference keys and AbsQuantita can only be set inside this class.
            ''' DataArrivoMerce and DisponibileAMagazzino can be written from outside.
            ''' </summary>
            Public Property Data As Integer
                Get
                    Return _Data
                End Get
                Private Set(value As Integer)
                    _Data = value
                End Set
            End Property

            Public Property Tipo As String
                Get
                    Return _Tipo
                End Get
                Private Set(value As String)
                    _Tipo = value
                End Set
            End Property

            Public Property ChiaveTestataRif As Integer
                Get
                    Return _ChiaveTestataRif
                End Get
                Private Set(value As Integer)
                    _ChiaveTestataRif = value
                End Set
            End Property

            Public Property ChiaveRigaRif As Integer
                Get
                    Return _ChiaveRigaRif
                End Get
                Private Set(value As Integer)
                    _ChiaveRigaRif = value
                End Set
            End Property

            Public Property AbsQuantita As Decimal
                Get
                    Return _AbsQuantita
                End Get
                Private Set(value As Decimal)
                    _AbsQuantita = value
                End Set
            End Property

            Public Property DataArrivoMerce As Integer
                Get
                    Return _DataArrivoMerce
                End Get
                Set(value As Integer)
                    _DataArrivoMerce = value
                End Set
            End Property

            Public Property DisponibileAMagazzino As Boolean
                Get
                    Return _DisponibileAMagazzino
                End Get
                Set(value As Boolean)
                    _DisponibileAMagazzino = value
                End Set
            End Property

            ''' <summary>
            ''' A commitment movement frees nothing. Otherwise Libera is the absolute quantity minus
            ''' everything reserved from it: AbsQuantita 10 with Riservate values 3 and 2 gives 5.
            ''' </summary>
            Public ReadOnly Property Libera As Decimal
                Get
                    If IsImpegno Then
                        Return 0
                    ElseIf Riservate Is Nothing OrElse Riservate.Count = 0 Then
                        Return AbsQuantita
                    Else
                        Return AbsQuantita - Riservate.Values.Sum
                    End If
                End Get
            End Property

            Public ReadOnly Property IsArrivo As Boolean
                Get
                    ' Tipo is upper-cased before the lookup, so a lower-case code such as 'oa'
                    ' also counts as an arrival.
                    Return {"G", "AR", "VT", "OA", "OT", "OP"}.Contains(Tipo.ToUpper)
                End Get
            End Property

            Public ReadOnly Property IsOrdineArrivo As Boolean
                Get
                    ' These codes are a subset of the arrival codes, so any movement with
                    ' IsOrdineArrivo true also has IsArrivo true.
                    Return {"OA", "OT", "OP"}.Contains(Tipo.ToUpper)
                End Get
            End Property
        End Class
    End Class
#End Region
End Class
