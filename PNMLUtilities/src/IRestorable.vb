''' <summary>
''' Objects snapshot state through Backup and reapply it through Restore; the delegate supplies one.
''' </summary>
Public Delegate Function IRestorableProvider() As IRestorable

Public Interface IRestorable
    Function Backup() As Object
    Sub Restore(ByVal backup As Object)
End Interface
