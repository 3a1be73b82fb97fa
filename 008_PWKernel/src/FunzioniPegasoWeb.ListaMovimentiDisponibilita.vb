' Allocates the list's commitment movements (IsImpegno) against its arrival movements (IsArrivo),
' in list order, through MovimentoDisponibilita.UsaQuantita. Each commitment draws first on
' quantities that arrivals reserved for its row and then on any free quantity. Arrivals are
' changed as they are consumed, so later commitments, and any later call, see only what is left.
' ModalitaCalcolo chooses the output: the date stock covers a quantity, covered quantities per
' "IV" row in HashDispOrdini plus the leftover total, or a date stamped on each commitment. Only a
' list built with a ModalitaDisponibilita can be analysed.
Imports TelnoVan.TelnoVan
Imports TelnoVan.TelnoVanExt
Imports TelnoVan.Extensions

Partial Public Class FunzioniPegasoWeb

  Partial Public Class CalcoloDisponibilita

    Partial Public Class ListaMovimentiDisponibilita
      Inherits List(Of MovimentoDisponibilita)

      ''' <summary>
      ''' In DisponibilitaSuOrdine, esclScorta skips "S" commitments, and qtaMenoImp drops every
      ''' reservation and ignores arrivals that are IsOrdineArrivo.
      ''' </summary>
      Public ReadOnly Property ModalitaDisponibilita As modDisponibilita
      ''' <summary>
      ''' True only when the list is built with a ModalitaDisponibilita; AnalizzaMovimenti throws
      ''' when it is False.
      ''' </summary>
      Private ReadOnly Property AbilitaCalcoloMovimenti As Boolean

      ''' <summary>
      ''' The list built here can only collect movements; AnalizzaMovimenti throws on it.
      ''' </summary>
      Public Sub New()
        Me.AbilitaCalcoloMovimenti = False
      End Sub

      Public Sub New(ByVal ModalitaDisponibilita As modDisponibilita)

        Me.ModalitaDisponibilita = ModalitaDisponibilita
        Me.AbilitaCalcoloMovimenti = True

      End Sub

      ''' <summary>
      ''' Building each movement can run database queries (reservations for order and arrival types,
      ''' received quantity for "IV" with CalcolaAppr), so Add runs them on the given connection.
      ''' </summary>
      Public Overloads Sub Add(ByVal Login As StrutturaLogin, ByRef DBData As Odbc.OdbcConnection, ByVal Data As Integer, ByVal Tipo As String, ByVal ChiaveTestataRif As Integer, ByVal ChiaveRigaRif As Integer, ByVal Quantita As Decimal, Optional ByVal CalcolaAppr As Boolean = False)
        Me.Add(New MovimentoDisponibilita(Login, DBData, Nothing, Data, Tipo, ChiaveTestataRif, ChiaveRigaRif, Quantita, CalcolaAppr))
      End Sub

      Public Overloads Sub Add(ByVal Login As StrutturaLogin, ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Data As Integer, ByVal Tipo As String, ByVal ChiaveTestataRif As Integer, ByVal ChiaveRigaRif As Integer, ByVal Quantita As Decimal, Optional ByVal CalcolaAppr As Boolean = False)
        Me.Add(New MovimentoDisponibilita(Login, DBData, DBDataTran, Data, Tipo, ChiaveTestataRif, ChiaveRigaRif, Quantita, CalcolaAppr))
      End Sub

      ''' <summary>
      ''' Results come back through the ByRef arguments. Which arguments are read or written depends
      ''' on ModCalcolo, and DataArrivoMerce writes onto the commitments instead.
      ''' ChiaveRigaImpegnoVendita &gt; 0 stops the pass after that row's commitment.
      ''' </summary>
      Public Sub AnalizzaMovimenti(ByVal ModCalcolo As ModalitaCalcolo,
                                   ByVal Quantita As Nullable(Of Decimal),
                                   ByRef Disponibilita As Nullable(Of Decimal),
                                   ByRef DataUltimaDisponibilita As Nullable(Of Int32),
                                   ByRef HashDispOrdini As Dictionary(Of Integer, Decimal),
                                   ByRef QtaResidua As Nullable(Of Decimal),
                                   Optional ByVal ChiaveRigaImpegnoVendita As Integer = 0)

        Debug.Assert(Me.AbilitaCalcoloMovimenti, "Il calcolo deve essere attivo: Utilizzato costruttore senza modalita calcolo ")

        ' The assert fires only in debug builds, so the throw keeps release builds from running
        ' without a mode.
        If Not Me.AbilitaCalcoloMovimenti Then Throw New Exception("Modalita calcolo non impostata")

        ' These checks run only in debug builds; DataArrivoMerce needs none of the ByRef values.
        Select Case ModCalcolo
          Case ModalitaCalcolo.DataDisponibilita
            Debug.Assert(Quantita.HasValue, "Per la modalita di calcolo DataDisponibilita deve essere definita la Quantita")
            Debug.Assert(Disponibilita.HasValue, "Per la modalita di calcolo DataDisponibilita deve essere definita la Disponibilita")
            Debug.Assert(DataUltimaDisponibilita.HasValue, "Per la modalita di calcolo DataDisponibilita deve essere definita la DataUltimaDisponibilita")

          Case ModalitaCalcolo.DisponibilitaSuOrdine
            Debug.Assert(HashDispOrdini IsNot Nothing, "Per la modalita di calcolo DisponibilitaSuOrdine deve essere definito l'HashDispOrdini")
            Debug.Assert(QtaResidua.HasValue, "Per la modalita di calcolo DisponibilitaSuOrdine deve essere definita la QtaResidua")
        End Select

        Dim ImpegnoRigaTrovato As Boolean = False

        For Each Impegno In From m In Me Where m.IsImpegno
          ' Never True when ChiaveRigaImpegnoVendita is 0, so then every commitment is processed.
          ImpegnoRigaTrovato = ChiaveRigaImpegnoVendita > 0 AndAlso Impegno.ChiaveRigaRif = ChiaveRigaImpegnoVendita

          If ModCalcolo = ModalitaCalcolo.DisponibilitaSuOrdine AndAlso Me.ModalitaDisponibilita = modDisponibilita.esclScorta AndAlso (Impegno.Tipo = "S") Then Continue For

          Dim QtaMovimento As Decimal = Impegno.AbsQuantita

          ' Reset for each commitment, so the value returned comes from the last commitment
          ' processed.
          DataUltimaDisponibilita = 0

          ' Clearing the reservations makes every commitment draw only on free quantity.
          If ModCalcolo = ModalitaCalcolo.DisponibilitaSuOrdine AndAlso Me.ModalitaDisponibilita = modDisponibilita.qtaMenoImp Then
            ' Ricostruisce le riservazioni
            For Each Arr In Me
              If Not Arr.IsArrivo Then Continue For
              If Arr.Riservate Is Nothing OrElse Arr.Riservate.Count <= 0 Then Continue For

              Arr.RilasciaQtaRiservata()
            Next
          End If

          If ModCalcolo = ModalitaCalcolo.DataDisponibilita OrElse ModCalcolo = ModalitaCalcolo.DataArrivoMerce OrElse
             (ModCalcolo = ModalitaCalcolo.DisponibilitaSuOrdine AndAlso Not ModalitaDisponibilita = modDisponibilita.qtaMenoImp) Then
            ' Utilizza le disponibilita riservate al documento
            For Each ArrivoCollegatoOE In Me

              If Not ArrivoCollegatoOE.IsArrivo Then Continue For
              ' Only arrivals holding a reservation keyed by this commitment's row take part here.
              If ArrivoCollegatoOE.Riservate Is Nothing OrElse Not ArrivoCollegatoOE.Riservate.ContainsKey(Impegno.ChiaveRigaRif) Then Continue For

              ' The commitment is already covered, so its reservation on this later arrival is
              ' dropped.
              If QtaMovimento = 0 Then
                ' E' stato utilizzato il Max della quantita del movimento
                ArrivoCollegatoOE.RilasciaQtaRiservata(Impegno.ChiaveRigaRif)
              Else
                ' Confronta con la quantita disponibile dell arrivo
                QtaMovimento = ArrivoCollegatoOE.UsaQuantita(QtaMovimento, Impegno.ChiaveRigaRif)

                If QtaMovimento = 0 Then
                  Select Case ModCalcolo
                    Case ModalitaCalcolo.DataDisponibilita
                      ' Only the first reserved arrival that completes the commitment sets the
                      ' date.
                      If DataUltimaDisponibilita = 0 Then

                        ' Example: the requested row with Quantita 5 on an arrival with Libera 3
                        ' gives 8; any other row gives 3.
                        Disponibilita = If(ImpegnoRigaTrovato, Quantita, 0) + ArrivoCollegatoOE.Libera
                        DataUltimaDisponibilita = ArrivoCollegatoOE.Data

                      End If

                    Case ModalitaCalcolo.DisponibilitaSuOrdine
                      If Impegno.Tipo = "IV" Then
                        ' Dictionary.Add throws if the row key is already present.
                        HashDispOrdini.Add(Impegno.ChiaveRigaRif, Impegno.AbsQuantita)
                      End If

                    Case ModalitaCalcolo.DataArrivoMerce
                      ' Keeps the latest date among the arrivals used.
                      Impegno.DataArrivoMerce = Math.Max(Impegno.DataArrivoMerce, ArrivoCollegatoOE.Data)
                  End Select
                End If

              End If

            Next
          End If

          ' Cerca disponibilta sui restanti arrivi
          If QtaMovimento > 0 Then

            For Each ArrivoOggi In Me

              If Not ArrivoOggi.IsArrivo Then Continue For

              ' Under qtaMenoImp, only arrivals that are not IsOrdineArrivo count.
              If ModCalcolo = ModalitaCalcolo.DisponibilitaSuOrdine AndAlso Me.ModalitaDisponibilita = modDisponibilita.qtaMenoImp AndAlso ArrivoOggi.IsOrdineArrivo Then Continue For

              ' Example: 10 still needed and an arrival with Libera 4 returns 6 and lowers that
              ' arrival's AbsQuantita by 4.
              QtaMovimento = ArrivoOggi.UsaQuantita(QtaMovimento, Impegno.ChiaveRigaRif)

              If QtaMovimento = 0 Then

                Select Case ModCalcolo
                  Case ModalitaCalcolo.DataDisponibilita
                    Disponibilita = If(ImpegnoRigaTrovato, Quantita, 0) + ArrivoOggi.Libera

                    ' Data ultima disp la modifica in caso di giacente con data = data oggi
                    Dim DataFCita As Int32 = ArrivoOggi.Data
                    ' Giacenza-type "G" arrivals count as available today rather than at their own
                    ' date.
                    If ArrivoOggi.Tipo = "G" Then DataFCita = DateTime.Today.ToInt
                    DataUltimaDisponibilita = Math.Max(DataUltimaDisponibilita.Value, DataFCita)

                  Case ModalitaCalcolo.DisponibilitaSuOrdine
                    If Impegno.Tipo = "IV" Then
                      HashDispOrdini.Add(Impegno.ChiaveRigaRif, Impegno.AbsQuantita)
                    End If

                  Case ModalitaCalcolo.DataArrivoMerce
                    Dim DataFCita As Int32 = ArrivoOggi.Data

                    Impegno.DataArrivoMerce = Math.Max(Impegno.DataArrivoMerce, DataFCita)

                    Impegno.DisponibileAMagazzino = True

                End Select


                ' Stops at the first arrival that completes the commitment, so later arrivals stay
                ' untouched for the next commitment.
                Exit For
              End If

            Next

          End If

          ' A partly covered "IV" commitment records only the covered part. Example: AbsQuantita
          ' 10 with 4 uncovered records 6. A fully uncovered one records nothing.
          If ModCalcolo = ModalitaCalcolo.DisponibilitaSuOrdine AndAlso
             Impegno.Tipo = "IV" AndAlso QtaMovimento > 0 AndAlso
             QtaMovimento <> Impegno.AbsQuantita AndAlso
             Impegno.Tipo = "IV" Then

            HashDispOrdini.Add(Impegno.ChiaveRigaRif, Impegno.AbsQuantita - QtaMovimento)
          End If

          If ImpegnoRigaTrovato Then Exit For

        Next

        If ModCalcolo = ModalitaCalcolo.DisponibilitaSuOrdine Then
          ' Sums what is still free on non-commitment movements after all consumption.
          QtaResidua = CDec(Aggregate m In Me
                            Where Not m.IsImpegno AndAlso ((ModalitaDisponibilita <> modDisponibilita.qtaMenoImp) OrElse (ModalitaDisponibilita = modDisponibilita.qtaMenoImp AndAlso Not m.IsOrdineArrivo))
                            Into Sum(m.Libera))

        End If

      End Sub

    End Class

  End Class

End Class
