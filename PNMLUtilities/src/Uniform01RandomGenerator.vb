' Wraps System.Random to implement IUniform01RandomGenerator; its interface members are private,
' so callers reach them only through the interface.
Imports System.Math

Public Class Uniform01RandomGenerator
  Implements IUniform01RandomGenerator

  Public Sub New()
    _rg = New Random()
  End Sub

#Region "private"

  ''' <summary>
  ''' Replaces the generator, so later draws follow this seed's sequence.
  ''' </summary>
  Protected Sub SetSeed(ByVal seed As Integer)
    _rg = New Random(seed)
  End Sub

  Private ReadOnly Property Next01() As Integer Implements IUniform01RandomGenerator.Next
    Get
      Return _rg.Next()
    End Get
  End Property

  Private ReadOnly Property NextDouble() As Double Implements IUniform01RandomGenerator.NextDouble
    Get
      Return _rg.NextDouble()
    End Get
  End Property

  Private _rg As Random

#End Region

End Class
