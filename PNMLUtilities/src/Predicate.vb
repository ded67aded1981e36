''' <summary>
''' Parameterless function signature that answers a yes-or-no question by returning a Boolean.
''' </summary>
Public Delegate Function Predicate() As Boolean
