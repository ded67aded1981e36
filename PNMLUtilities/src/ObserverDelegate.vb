''' <summary>
''' Parameterless callback signature passed to AddObserver on the observable value interfaces.
''' </summary>
Public Delegate Sub ObserverDelegate()
