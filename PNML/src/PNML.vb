Imports System.Drawing
Imports PNML.Collections

Namespace PNML

  ''' <summary>
  ''' An object of a net: a node, an arc or a page. It keeps the element it was read from, so an
  ''' export writes back all that was read, and an edit changes that element.
  ''' </summary>
  Public MustInherit Class PNMLObject

    Friend Sub New(ByVal doc As PNMLDocument, ByVal element As XmlElement)
      Document = doc
      Xml = element
    End Sub

    Public ReadOnly Document As PNMLDocument
    Public ReadOnly Xml As XmlElement

    Public ReadOnly Property Id() As String
      Get
        Return Xml.GetAttribute("id")
      End Get
    End Property

    ''' <summary>
    ''' The text of name/text, or Nothing when the object has no name.
    ''' </summary>
    Public ReadOnly Property Name() As String
      Get
        Return ChildText("name", "text")
      End Get
    End Property

    ''' <summary>
    ''' graphics/position, or (0, 0) when the object has none.
    ''' </summary>
    Public ReadOnly Property Position() As PointF
      Get
        Dim pos As XmlElement = Child(Child(Xml, "graphics"), "position")
        If pos Is Nothing Then Return PointF.Empty
        Return New PointF(Val(pos.GetAttribute("x")), Val(pos.GetAttribute("y")))
      End Get
    End Property

    ''' <summary>
    ''' The first child element of that local name, in any namespace, or Nothing.
    ''' </summary>
    Friend Shared Function Child(ByVal element As XmlElement, ByVal localName As String) As XmlElement
      If element Is Nothing Then Return Nothing
      Return element.ChildNodes.OfType(Of XmlElement)().FirstOrDefault(Function(e) e.LocalName = localName)
    End Function

    ''' <summary>
    ''' The trimmed text at the end of a path of child elements, or Nothing when one is missing.
    ''' </summary>
    Protected Function ChildText(ByVal ParamArray path() As String) As String
      Dim element As XmlElement = Xml
      For Each localName As String In path
        element = Child(element, localName)
      Next
      If element Is Nothing Then Return Nothing
      Return element.InnerText.Trim
    End Function

  End Class

  Public Class PNMLPlace
    Inherits PNMLObject

    Friend Sub New(ByVal doc As PNMLDocument, ByVal element As XmlElement)
      MyBase.New(doc, element)
    End Sub

    ''' <summary>
    ''' The initial marking, initialMarking/text; no tokens when it is absent.
    ''' </summary>
    Public ReadOnly Property Marking() As PNMLMarking
      Get
        Return New PNMLMarking(CInt(Val(ChildText("initialMarking", "text"))))
      End Get
    End Property

  End Class

  Public Class PNMLMarking

    Friend Sub New(ByVal tokens As Integer)
      Count = tokens
    End Sub

    Public ReadOnly Count As Integer

  End Class

  Public Class PNMLTransition
    Inherits PNMLObject

    Friend Sub New(ByVal doc As PNMLDocument, ByVal element As XmlElement)
      MyBase.New(doc, element)
    End Sub

    ''' <summary>
    ''' The input places, each as often as the weights of its arcs to this transition add up to.
    ''' Arcs from or to reference nodes count for the node they finally refer to.
    ''' </summary>
    Public ReadOnly Property PreDerefBag() As IPNMLPlaceBagRO
      Get
        Return derefBag(True)
      End Get
    End Property

    Public ReadOnly Property PostDerefBag() As IPNMLPlaceBagRO
      Get
        Return derefBag(False)
      End Get
    End Property

    Private Function derefBag(ByVal pre As Boolean) As IPNMLPlaceBagRO
      Dim bag As New PNMLPlaceBag
      For Each arc As PNMLArc In Document.Objects.OfType(Of PNMLArc)()
        Dim place As PNMLPlace = TryCast(PNMLDocument.Deref(If(pre, arc.Source, arc.Target)), PNMLPlace)
        If place IsNot Nothing AndAlso PNMLDocument.Deref(If(pre, arc.Target, arc.Source)) Is Me Then
          bag.Add(place, arc.Weight)
        End If
      Next
      Return bag
    End Function

  End Class

  ''' <summary>
  ''' A referencePlace or referenceTransition: it stands for the node that its ref names.
  ''' </summary>
  Public Class PNMLReference
    Inherits PNMLObject

    Friend Sub New(ByVal doc As PNMLDocument, ByVal element As XmlElement)
      MyBase.New(doc, element)
    End Sub

  End Class

  Public Class PNMLArc
    Inherits PNMLObject

    Friend Sub New(ByVal doc As PNMLDocument, ByVal element As XmlElement)
      MyBase.New(doc, element)
    End Sub

    Public ReadOnly Property Source() As PNMLObject
      Get
        Return Document.Node(Xml.GetAttribute("source"))
      End Get
    End Property

    Public ReadOnly Property Target() As PNMLObject
      Get
        Return Document.Node(Xml.GetAttribute("target"))
      End Get
    End Property

    ''' <summary>
    ''' inscription/text; 1 when it is absent.
    ''' </summary>
    Public ReadOnly Property Weight() As Integer
      Get
        Dim inscription As String = ChildText("inscription", "text")
        If inscription = "" Then Return 1
        Return CInt(Val(inscription))
      End Get
    End Property

  End Class

  Public Class PNMLPage
    Inherits PNMLObject

    Friend Sub New(ByVal doc As PNMLDocument, ByVal element As XmlElement, ByVal pageContent As List(Of PNMLObject))
      MyBase.New(doc, element)
      Content = pageContent
    End Sub

    ''' <summary>
    ''' The nodes, arcs and pages directly on this page.
    ''' </summary>
    Public ReadOnly Content As List(Of PNMLObject)

  End Class

  ''' <summary>
  ''' A PNML document: its nets, their pages, nested pages included, and all that they hold.
  ''' </summary>
  Public Class PNMLDocument

    Friend Sub New(ByVal document As XmlDocument)
      Xml = document
      For Each net As XmlElement In document.DocumentElement.ChildNodes.OfType(Of XmlElement)()
        If net.LocalName = "net" Then _content.AddRange(read(net))
      Next
    End Sub

    Public ReadOnly Xml As XmlDocument

    ''' <summary>
    ''' Every place and every transition of every net and page, in document order.
    ''' </summary>
    Public ReadOnly place As New PNMLPlaces
    Public ReadOnly trans As New PNMLTransitions

    ''' <summary>
    ''' Every node, arc and page.
    ''' </summary>
    Friend ReadOnly Objects As New List(Of PNMLObject)

    ''' <summary>
    ''' What stands directly in each net: its nodes, arcs and pages.
    ''' </summary>
    Public ReadOnly Property ContentAsSelection() As List(Of PNMLObject)
      Get
        Return New List(Of PNMLObject)(_content)
      End Get
    End Property

    ''' <summary>
    ''' The object of that id, or Nothing.
    ''' </summary>
    Friend Function Node(ByVal id As String) As PNMLObject
      Dim res As PNMLObject = Nothing
      _byId.TryGetValue(id, res)
      Return res
    End Function

    ''' <summary>
    ''' Follows a reference node to the node it finally refers to; any other object is itself.
    ''' </summary>
    Friend Shared Function Deref(ByVal obj As PNMLObject) As PNMLObject
      Do While TypeOf obj Is PNMLReference
        obj = obj.Document.Node(obj.Xml.GetAttribute("ref"))
      Loop
      Return obj
    End Function

#Region "private"

    Private Function read(ByVal container As XmlElement) As List(Of PNMLObject)
      Dim content As New List(Of PNMLObject)
      For Each element As XmlElement In container.ChildNodes.OfType(Of XmlElement)()
        Dim obj As PNMLObject
        Select Case element.LocalName
          Case "place"
            obj = New PNMLPlace(Me, element)
            place.Add(obj)
          Case "transition"
            obj = New PNMLTransition(Me, element)
            trans.Add(obj)
          Case "referencePlace", "referenceTransition"
            obj = New PNMLReference(Me, element)
          Case "arc"
            obj = New PNMLArc(Me, element)
          Case "page"
            obj = New PNMLPage(Me, element, read(element))
          Case Else
            Continue For
        End Select
        Objects.Add(obj)
        _byId(obj.Id) = obj
        content.Add(obj)
      Next
      Return content
    End Function

    Private _content As New List(Of PNMLObject)
    Private _byId As New Dictionary(Of String, PNMLObject)

#End Region

  End Class

End Namespace
