''' <summary>
''' Adds observer registration and cloning to a definable double value.
''' </summary>
Public Interface IDoubleObservable
    Inherits IDoubleDefinable
    Sub AddObserver(ByVal obs As ObserverDelegate)
    Function Clone() As IDoubleObservable
End Interface
