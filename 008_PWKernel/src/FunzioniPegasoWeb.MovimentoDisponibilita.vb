' Models one stock movement that holds its remaining quantity in AbsQuantita, which UsaQuantita
' consumes. Consumption goes through a per-row reservation in Riservate or through Libera. On
' construction, order and arrival movements load their reservations from the database, and "IV"
' movements can load their received quantity. Every query keeps rows whose company is null, empty
' or Login.Azienda and whose status is null or empty.
Imports TelnoVan.TelnoVan
Imports TelnoVan.TelnoVanExt
Imports TelnoVan.Extensions

Partial Public Class FunzioniPegasoWeb

  Partial Public Class CalcoloDisponibilita
    Partial Public Class MovimentoDisponibilita
      ''' <summary>
      ''' Runs without a transaction by passing Nothing to the full constructor.
      ''' </summary>
      Public Sub New(ByVal Login As StrutturaLogin, ByRef DBData As Odbc.OdbcConnection, ByVal Data As Int32, ByVal Tipo As String, ByVal ChiaveTestataRif As Integer, ByVal ChiaveRigaRif As Integer, ByVal Quantita As Decimal, Optional ByVal CalcolaAppr As Boolean = False)
        Me.New(Login, DBData, Nothing, Data, Tipo, ChiaveTestataRif, ChiaveRigaRif, Quantita, CalcolaAppr)
      End Sub
      ''' <summary>
      ''' Tipo must not be Nothing, because the Is* properties call ToUpper on it. AbsQuantita and
      ''' Riservate must be set before CalcolaQtaRiservate, which fills the map and caps it by
      ''' AbsQuantita.
      ''' </summary>
      Public Sub New(ByVal Login As StrutturaLogin, ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Data As Int32, ByVal Tipo As String, ByVal ChiaveTestataRif As Integer, ByVal ChiaveRigaRif As Integer, ByVal Quantita As Decimal, Optional ByVal CalcolaAppr As Boolean = False)

        Me.Data = Data
        Me.Tipo = Tipo
        Me.ChiaveTestataRif = ChiaveTestataRif
        Me.ChiaveRigaRif = ChiaveRigaRif
        Me.AbsQuantita = Quantita
        Me.Riservate = New Dictionary(Of Integer, Decimal)

        If Me.IsOrdineArrivo OrElse Me.IsArrivoMerce Then
          Me.CalcolaQtaRiservate(Login, DBData, DBDataTran)
        End If

        If CalcolaAppr AndAlso Tipo.Equals("IV") Then
          Me.Ricevuta = Me.CalcolaQtaRicevuta(Login, DBData, DBDataTran)
        End If

      End Sub

      ''' <summary>
      ''' Returns the quantity received on requests for this order row minus the quantity returned,
      ''' floored at 0. Example: 10 received and 12 returned gives 0.
      ''' </summary>
      Private Function CalcolaQtaRicevuta(ByVal Login As StrutturaLogin, ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction) As Decimal
        ' Arrivi
        Dim CmdStringArr = "SELECT COALESCE(SUM(QUANTITARICEVUTA), 0) FROM dt_rich " &
                           "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') " &
                           "AND TIPORICHIESTA = 'V' AND CHIAVEORDINE = " & Me.ChiaveTestataRif & " AND CHIAVERIGAORDINE = " & Me.ChiaveRigaRif

        Dim CmdArr = New Odbc.OdbcCommand(CmdStringArr, DBData, DBDataTran)
        ' ODBC binds "?" by position, so the parameter name is ignored; a Nothing Azienda becomes
        ' "".
        CmdArr.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))

        Dim QtaArrivi = CmdArr.ExecuteScalar()
        If QtaArrivi Is DBNull.Value Then QtaArrivi = 0

        ' Resi
        Dim QtaReso As Decimal = 0
        ' Returns are summed over delivery rows whose order row is linked, through dt_rich_leg, to
        ' the same requests counted above.
        Dim CmdStringResi = "SELECT SUM(QUANTITA) " &
                            "FROM vl_ddtfor " &
                            "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') " &
                            "AND MATERIALEINENTRATA = " & 1 & " AND TIPOORDINE = 'A' " &
                            "AND CHIAVERIGAORDINE IN ( " &
                            "  SELECT CHIAVERIGAORDINE FROM dt_rich_leg " &
                            "WHERE CHIAVERICHIESTA IN ( " &
                            "     SELECT CHIAVE FROM dt_rich " &
                            "     WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') " &
                            "     AND TIPORICHIESTA = 'V' AND CHIAVEORDINE = " & Me.ChiaveTestataRif & " AND CHIAVERIGAORDINE = " & Me.ChiaveRigaRif & "   " &
                            ") AND TIPOORDINE = 'A' AND CHIAVERIGAORDINE > 0 " &
                            ")"

        Dim CmdReso = New Odbc.OdbcCommand(CmdStringResi, DBData, DBDataTran)
        CmdReso.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
        ' A second value is needed because the query holds two company placeholders.
        CmdReso.Parameters.AddWithValue("DITTA2", If(Login.Azienda, ""))
        Dim QtaResi = CmdReso.ExecuteScalar()
        If QtaResi Is DBNull.Value Then QtaResi = 0

        Return Math.Max(CDec(QtaArrivi) - CDec(QtaResi), 0)
      End Function

      ''' <summary>
      ''' Takes up to Qta from this movement and returns the part still uncovered.
      ''' </summary>
      Public Function UsaQuantita(ByVal Qta As Decimal,
                                  Optional ByVal ChiaveRigaRiservata As Integer = 0) As Decimal

        Dim QtaMagazzino As Decimal = 0
        ' When a reserved row key is given and present, only the reservation path is tried. If
        ' that reservation or AbsQuantita is not positive, nothing is taken and Libera is not
        ' consulted.
        If ChiaveRigaRiservata <> 0 AndAlso Me.Riservate IsNot Nothing AndAlso Me.Riservate.ContainsKey(ChiaveRigaRiservata) Then

          ' Se si sta controllando il movimento d'impegno che ha generato la riservazione, deve cmq usare la sua qta
          If Me.Riservate(ChiaveRigaRiservata) > 0 AndAlso Me.AbsQuantita > 0 Then
            ' Example: a reservation of 5 for row 7 with AbsQuantita 20 and Qta 8 takes 5, leaves
            ' AbsQuantita 15 and returns 3.
            QtaMagazzino = Math.Min(Me.Riservate(ChiaveRigaRiservata), Qta)

            ' The whole reservation is removed even when Qta used only part of it.
            Me.Riservate.Remove(ChiaveRigaRiservata)

            Me.AbsQuantita -= QtaMagazzino

          End If

        ElseIf Me.Libera > 0 Then
          ' Free path, taken when no reservation applies. Example: Libera 4 with Qta 10 takes 4
          ' and returns 6.
          QtaMagazzino = Math.Min(Me.Libera, Qta)

          Me.AbsQuantita -= QtaMagazzino

        End If

        Return Qta - QtaMagazzino

      End Function

      Public Sub RilasciaQtaRiservata()
        If Me.Riservate Is Nothing Then Exit Sub

        Me.Riservate.Clear()
      End Sub

      Public Sub RilasciaQtaRiservata(ChiaveRigaRiservata As Integer)
        If Me.Riservate Is Nothing OrElse Not Me.Riservate.ContainsKey(ChiaveRigaRiservata) Then Exit Sub

        Me.Riservate.Remove(ChiaveRigaRiservata)
      End Sub

      ''' <summary>
      ''' Finds which order this movement belongs to and stores, per request row, the quantity
      ''' reserved against it.
      ''' </summary>
      Private Sub CalcolaQtaRiservate(ByVal Login As StrutturaLogin, ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction)

        Dim CmdString As String = ""
        Dim Cmd As Odbc.OdbcCommand = Nothing
        Dim RS As Odbc.OdbcDataReader = Nothing
        Dim TipoOrdineImpegnato As String = ""
        Dim ChiaveRigaOrdine As Integer = 0, ChiaveOrdine As Integer = 0

        Dim QtaMovimento As Decimal

        ' An "AR" arrival reads its order type and keys from its delivery row. If no row is found,
        ' the keys stay 0 and the type stays empty.
        If Me.IsArrivoMerce Then

          'ripeto il tipo di documento di carico dalla riga DDT FOR 
          CmdString = "SELECT TIPOORDINE, CHIAVEORDINE, CHIAVERIGAORDINE FROM dt_ddtfor_rows " &
                      "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') " &
                      "AND CHIAVEDDT = " & Me.ChiaveTestataRif & " AND CHIAVE = " & Me.ChiaveRigaRif

          Cmd = New Odbc.OdbcCommand(CmdString, DBData, DBDataTran)
          Cmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
          RS = Cmd.ExecuteReader

          If RS.Read() Then
            TipoOrdineImpegnato = CStr(RS("TIPOORDINE"))
            ChiaveOrdine = CInt(RS("CHIAVEORDINE"))
            ChiaveRigaOrdine = CInt(RS("CHIAVERIGAORDINE"))
          End If
          RS.Close()

        Else

          ' Order movements map their Tipo to an order type and use their own keys.
          Select Case Me.Tipo
            Case "OA" : TipoOrdineImpegnato = "A"
            Case "OT" : TipoOrdineImpegnato = "C"
            Case "OP" : TipoOrdineImpegnato = "P"
          End Select

          ChiaveOrdine = Me.ChiaveTestataRif
          ChiaveRigaOrdine = Me.ChiaveRigaRif

        End If

        ' Groups linked requests by request row. Except for "AR", only rows with a positive
        ' outstanding amount (allocated minus received) are kept. The placeholders take company,
        ' company and order type in that order.
        CmdString = "SELECT dr.CHIAVERIGAORDINE, SUM(drl.COMPETENZA-dr.QUANTITARICEVUTA) AS COMPETENZA, SUM(drl.COMPETENZA) AS SOLOCOMPETENZA, SUM(dr.QUANTITARICEVUTA) AS QUANTITARICEVUTA " &
                    "FROM dt_rich dr " &
                    "LEFT JOIN dt_rich_leg drl ON dr.CHIAVE = drl.CHIAVERICHIESTA " &
                    "WHERE (dr.DITTA IS NULL OR dr.DITTA = '' OR dr.DITTA = ?) AND (dr.STATO IS NULL OR dr.STATO = '') " &
                    "AND (drl.DITTA IS NULL OR drl.DITTA = '' OR drl.DITTA = ?) AND (drl.STATO IS NULL OR drl.STATO = '') " &
                    "AND TIPORICHIESTA = 'V'" & If(Me.IsArrivoMerce, "", " AND (drl.COMPETENZA-dr.QUANTITARICEVUTA) > 0") & " " &
                    "AND drl.TIPOORDINE = ? " &
                    "AND drl.CHIAVEORDINE = " & ChiaveOrdine & " " &
                    "AND drl.CHIAVERIGAORDINE = " & ChiaveRigaOrdine & " " &
                    "GROUP BY dr.CHIAVERIGAORDINE"

        Cmd = New Odbc.OdbcCommand(CmdString, DBData, DBDataTran)
        Cmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
        Cmd.Parameters.AddWithValue("DITTA2", If(Login.Azienda, ""))
        Cmd.Parameters.AddWithValue("TIPOORDINE", TipoOrdineImpegnato)
        RS = Cmd.ExecuteReader

        QtaMovimento = Me.AbsQuantita

        While RS.Read

          If Me.IsArrivoMerce Then

            ' An "AR" arrival spreads its own quantity over the rows in reader order and stops
            ' when it runs out. Example: AbsQuantita 10 over rows needing 6 and 7 reserves 6 and
            ' 4.
            Dim QtaRiservata As Decimal = Math.Min(QtaMovimento, RS("SOLOCOMPETENZA"))

            QtaMovimento -= QtaRiservata

            Me.Riservate.Add(CInt(RS("CHIAVERIGAORDINE")), QtaRiservata)
            If QtaMovimento = 0 Then Exit While
          Else
            ' Order movements reserve each row's full outstanding amount, not capped by
            ' AbsQuantita.
            Me.Riservate.Add(CInt(RS("CHIAVERIGAORDINE")), CDec(RS("COMPETENZA")))
          End If

        End While

        RS.Close()


      End Sub

      Public Overloads Function ToString(Optional ByVal Prefix As String = "") As String

        ' Prefix starts every line, so nested dumps can be indented.
        Dim Ris As String = Prefix & "Data: " & Me.Data & Environment.NewLine &
                            Prefix & "Tipo: " & Me.Tipo & Environment.NewLine &
                            Prefix & "ChiaveTestataRif: " & Me.ChiaveTestataRif & Environment.NewLine &
                            Prefix & "ChiaveRigaRif: " & Me.ChiaveRigaRif & Environment.NewLine &
                            Prefix & "AbsQuantita: " & Me.AbsQuantita
        ' Libera is shown only for non-commitment movements.
        If Not Me.IsImpegno Then Ris &= Environment.NewLine & Prefix & "Libera: " & Me.Libera

        If Me.Riservate IsNot Nothing AndAlso Me.Riservate.Count > 0 Then
          Ris &= Environment.NewLine & Prefix & "Riservate {" & Environment.NewLine & (From r In Riservate Select Prefix & "  " & r.Key & ": " & r.Value).Concat(Environment.NewLine) & Environment.NewLine & Prefix & "}"
        End If

        Return Ris

      End Function

      Public ReadOnly Property IsArrivoMerce As Boolean
        Get
          ' The match ignores case, since Tipo is upper-cased first.
          Return {"AR"}.Contains(Me.Tipo.ToUpper)
        End Get

      End Property

      Public ReadOnly Property IsImpegno As Boolean
        Get
          ' Movement codes treated as commitments that consume arrivals.
          Return {"GE", "S", "IV", "IT", "IP"}.Contains(Me.Tipo.ToUpper)
        End Get
      End Property

      ''' <summary>
      ''' Request row key mapped to the quantity reserved for it on this movement.
      ''' </summary>
      Public Property Riservate As Dictionary(Of Integer, Decimal)
      ''' <summary>
      ''' Set only when CalcolaAppr is True and Tipo is "IV"; otherwise 0.
      ''' </summary>
      Public Property Ricevuta As Decimal
      Public Property Assegnata As Decimal

    End Class

  End Class


End Class
