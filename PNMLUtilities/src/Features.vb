''' <summary>
''' Fixed switches: experimental mode is off, and numbers are shown with at most two decimals.
''' </summary>
Public Module Features
  Public ReadOnly Property ExperimentalMode() As Boolean
    Get
      Return False
    End Get
  End Property

  Public Const DoubleFormat As String = "#######0.##"
End Module
