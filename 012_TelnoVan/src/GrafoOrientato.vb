''' <summary>
''' Directed graph with a set of unique nodes and a list of (from, to) edges; AggiungiNodo rejects a
''' repeated node, and AggiungiLato rejects a repeated edge and, unless InserimentoCreaNodi is set,
''' an edge touching an unknown node. ControllaPresenzaCicli returns True on a cycle, starting a
''' depth-first search only from nodes with both incoming and outgoing edges. ControllaCicli holds
''' the current path in Visitati and explored nodes in Finiti, returning False when an edge reaches
''' a node on the path. For path A,B,C,D and edge D-&gt;B, Out_CicloRilevato gets D,B, then C is
''' prepended while unwinding: C,D,B.
''' </summary>
Public MustInherit Class BaseGrafoOrientato(Of T)

  Public ReadOnly Nodi As New HashSet(Of T)
  Public ReadOnly Lati As New List(Of Tuple(Of T, T))

  Public InserimentoCreaNodi As Boolean

  Public Sub AggiungiNodo(Val As T)
    If Not Nodi.Add(Val) Then Throw New ArgumentException($"Chiave [{Val.ToString()}] già aggiunta al grafo")
  end Sub
  Public Sub AggiungiLato(Val1 As T, Val2 As T)
    If Not Nodi.Contains(Val1) AndAlso Not InserimentoCreaNodi Then Throw New ArgumentException("Chiave non presente nel grafo", NameOf(Val1))
    If Not Nodi.Contains(Val2) AndAlso Not InserimentoCreaNodi Then Throw New ArgumentException("Chiave non presente nel grafo", NameOf(Val2))
    Nodi.Add(Val1)
    Nodi.Add(Val2)
    Dim Lato As Tuple(Of T, T) = New Tuple(Of T, T)(Val1, Val2)
    If Lati.Contains(Lato) Then Throw New Data.ConstraintException($"Lato [{Val1.ToString()}] -> [{Val2.ToString()}] già presente nel grafo")
    Lati.Add(Lato)
  End Sub

  ''' <summary>Analizza i nodi nel grafo e le loro connessioni, ricercando al presenza di cicli interni ai nodi. Se presenti.. compaiono nell'output </summary>
  Public Function ControllaPresenzaCicli(Optional Out_CicloRilevato As List(Of T) = Nothing) As Boolean
    Dim Nodi_Analizzati As IEnumerable(Of T) = Nodi.Where(Function(Nodo) Lati.Any(Function(L) L.Item1.Equals(Nodo)) AndAlso Lati.Any(Function(L) L.Item2.Equals(Nodo)))
    If Nodi_Analizzati.Count = 0 Then Return False 'tutte le corse sono linée , giro 0

    Dim Nodi_Analizzati_Visited As New HashSet(Of T)
    For Each Nodo In Nodi_Analizzati
      If Nodi_Analizzati_Visited.Contains(Nodo) Then Continue For
      If Not ControllaCicli(Nodo, New List(Of T), Nodi_Analizzati_Visited, 0, Nodi_Analizzati, Out_CicloRilevato) Then Return True 'Cicli presenti
    Next
    Return False
  End Function
  Private Function ControllaCicli(Nodo As T, Visitati As List(Of T), Finiti As HashSet(Of T), MaxIter As Integer, DaAnalizzare As IEnumerable(Of T), Out_CicloRilevato As List(Of T)) As Boolean
    ' A path cannot hold more nodes than the graph has, so deeper recursion is never expected.
    If MaxIter > Nodi.Count Then Throw New Exception("Troppe iterazioni")
    Visitati.Add(Nodo)
    For Each Lato As Tuple(Of T, T) In Lati.Where(Function(L) L.Item1.Equals(Nodo))
      If Visitati.Contains(Lato.Item2) Then
        If Out_CicloRilevato IsNot Nothing Then Out_CicloRilevato.AddRange({Nodo, Lato.Item2})
        Return False
      ElseIf Finiti.Contains(Lato.Item2) Then
        'nulla
      Else
        If Not ControllaCicli(Lato.Item2, Visitati, Finiti, MaxIter + 1, DaAnalizzare, Out_CicloRilevato) Then
          If Out_CicloRilevato IsNot Nothing Then
            Dim Last As Integer = Visitati.IndexOf(Out_CicloRilevato.Last)
            Dim Self As Integer = Visitati.IndexOf(Nodo)
            If Self > Last Then Out_CicloRilevato.Insert(0, Nodo)
          End If
          Return False
        End If
      End If
    Next
    Visitati.Remove(Nodo)
    Finiti.Add(Nodo)
    Return True
  End Function

End Class

Public Class GrafoOrientatoStringa : Inherits BaseGrafoOrientato(Of String)

End Class
Public Class GrafoOrientato(Of T As Structure) : Inherits BaseGrafoOrientato(Of T)

End Class
