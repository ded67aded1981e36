''' <summary>
''' Adds observer registration and cloning to a definable integer value.
''' </summary>
Public Interface IIntegerObservable
    Inherits IIntegerDefinable
    Sub AddObserver(ByVal obs As ObserverDelegate)
    Function Clone() As IIntegerObservable
End Interface
