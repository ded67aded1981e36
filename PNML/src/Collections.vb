Namespace PNML.Collections

  Public Class PNMLPlaces
    Inherits List(Of PNMLPlace)
  End Class

  Public Class PNMLTransitions
    Inherits List(Of PNMLTransition)
  End Class

  ''' <summary>
  ''' A bag of places that can only be read: how many times each place is in it.
  ''' </summary>
  Public Interface IPNMLPlaceBagRO
    ''' <summary>
    ''' 0 for a place that is not in the bag.
    ''' </summary>
    Function Count(ByVal place As PNMLPlace) As Integer
  End Interface

  Friend Class PNMLPlaceBag
    Implements IPNMLPlaceBagRO

    Public Sub Add(ByVal place As PNMLPlace, ByVal times As Integer)
      _counts(place) = Count(place) + times
    End Sub

    Public Function Count(ByVal place As PNMLPlace) As Integer Implements IPNMLPlaceBagRO.Count
      Dim res As Integer = 0
      _counts.TryGetValue(place, res)
      Return res
    End Function

    Private _counts As New Dictionary(Of PNMLPlace, Integer)

  End Class

End Namespace
