' Maps string ids to StringCollections, using a Hashtable for lookup and a StringCollection of
' keys in insertion order for Contains and toString. Change, Add, Remove and Clear update both
' structures together, so the two never disagree about which ids exist.
Imports System.Collections.Specialized

Public Class StringToStringCollection

  Public Sub New()
    MyBase.New()
  End Sub

  Private Sub change(ByVal id As String, ByVal collection As StringCollection)
    If Not Contains(id) Then
      _items.Add(id, collection)
      _keys.Add(id)
    Else
      _items(id) = collection
    End If
  End Sub

  Private Function getItem(ByVal id As String) As StringCollection
    If Contains(id) Then
      Return DirectCast(_items(id), StringCollection)
    Else
      ' An unknown id reads as Nothing rather than throwing.
      Return Nothing
    End If
  End Function

  ''' <summary>
  ''' Unlike the Item setter, Add leaves the collection of an existing id unchanged.
  ''' </summary>
  Public Sub Add(ByVal id As String, ByVal collection As StringCollection)
    If Not Contains(id) Then
      _items.Add(id, collection)
      _keys.Add(id)
    End If
  End Sub

  Public Sub Remove(ByVal id As String)
    _items.Remove(id)
    _keys.Remove(id)
  End Sub

  ReadOnly Property Count() As Integer
    Get
      Return _items.Count
    End Get
  End Property

  ReadOnly Property isEmpty() As Boolean
    Get
      Return Count = 0
    End Get
  End Property

  Default Property Item(ByVal id As String) As StringCollection
    Get
      Return getItem(id)
    End Get
    Set(ByVal value As StringCollection)
      change(id, value)
    End Set
  End Property

  Public Sub Clear()
    _items.Clear()
    _keys.Clear()
  End Sub

  Public Overloads Function Contains(ByVal id As String) As Boolean
    Return _keys.Contains(id)
  End Function

  Public Overrides Function toString() As String
    Dim res As String = "{StringToStringCollection}" & Environment.NewLine
    Dim str As String
    For Each str In _keys
      ' Example: id "a" holding {x, y} produces the line "*) a - x,y".
      res += "*) " & str & " - " & makeString(getItem(str)) & Environment.NewLine
    Next
    Return res
  End Function

  Private Function makeString(ByVal sc As StringCollection) As String
    Dim res As String = ""
    Dim si As String
    For Each si In sc
      res += "," & si
    Next
    ' An empty collection gives an empty string; otherwise the leading comma is dropped.
    If res.Length = 0 Then Return res
    Return res.Substring(1)
  End Function

  Private _items As New Hashtable
  Private _keys As New StringCollection

End Class
