Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports PNML

Namespace PNMLImaging

  ''' <summary>
  ''' Draws a net from the positions of its nodes: places as circles with their tokens,
  ''' transitions as squares, arcs as arrows with their weight when over 1, names under the nodes.
  ''' The picture spans the nodes plus a margin, scaled by the zoom.
  ''' </summary>
  Public Class Imager

    Public Shared Function BitmapWithNet(ByVal doc As PNMLDocument, ByVal transparent As Boolean, ByVal zoom As Single) As Bitmap
      Dim area As RectangleF = netArea(doc)
      Dim size As Size = pixelSize(area, zoom)
      Dim res As New Bitmap(size.Width, size.Height)
      Using g As Graphics = Graphics.FromImage(res)
        draw(g, doc, area, transparent, zoom)
      End Using
      Return res
    End Function

    ''' <summary>
    ''' The same drawing as BitmapWithNet, recorded into a metafile of the same size.
    ''' </summary>
    Public Shared Function MetaFileWithNet(ByVal doc As PNMLDocument, ByVal transparent As Boolean, ByVal zoom As Single) As Metafile
      Dim area As RectangleF = netArea(doc)
      Dim frame As New RectangleF(PointF.Empty, pixelSize(area, zoom))
      Dim res As Metafile
      Using reference As New Bitmap(1, 1), referenceGraphics As Graphics = Graphics.FromImage(reference)
        Dim hdc As IntPtr = referenceGraphics.GetHdc
        res = New Metafile(New IO.MemoryStream, hdc, frame, MetafileFrameUnit.Pixel)
        referenceGraphics.ReleaseHdc(hdc)
      End Using
      Using g As Graphics = Graphics.FromImage(res)
        draw(g, doc, area, transparent, zoom)
      End Using
      Return res
    End Function

#Region "private"

    Private Const margin As Single = 40, radius As Single = 15

    ''' <summary>
    ''' Places, transitions and reference nodes, on every page.
    ''' </summary>
    Private Shared Function nodes(ByVal doc As PNMLDocument) As IEnumerable(Of PNMLObject)
      Return doc.Objects.Where(Function(o) Not TypeOf o Is PNMLArc AndAlso Not TypeOf o Is PNMLPage)
    End Function

    ''' <summary>
    ''' The positions' bounds with the margin around them, unscaled.
    ''' </summary>
    Private Shared Function netArea(ByVal doc As PNMLDocument) As RectangleF
      Dim xs = nodes(doc).Select(Function(n) n.Position.X).DefaultIfEmpty(0)
      Dim ys = nodes(doc).Select(Function(n) n.Position.Y).DefaultIfEmpty(0)
      Return RectangleF.FromLTRB(xs.Min - margin, ys.Min - margin, xs.Max + margin, ys.Max + margin)
    End Function

    ''' <summary>
    ''' The area scaled by the zoom, in whole pixels: the size of both the bitmap and the metafile.
    ''' </summary>
    Private Shared Function pixelSize(ByVal area As RectangleF, ByVal zoom As Single) As Size
      Return New Size(CInt(Math.Ceiling(area.Width * zoom)), CInt(Math.Ceiling(area.Height * zoom)))
    End Function

    Private Shared Sub draw(ByVal g As Graphics, ByVal doc As PNMLDocument, ByVal area As RectangleF, ByVal transparent As Boolean, ByVal zoom As Single)
      g.Clear(If(transparent, Color.Transparent, Color.White))
      g.SmoothingMode = SmoothingMode.AntiAlias
      g.ScaleTransform(zoom, zoom)
      g.TranslateTransform(-area.X, -area.Y)
      Using font As New Font(FontFamily.GenericSansSerif, 9), pen As New Pen(Color.Black), arrow As New Pen(Color.Black),
            centred As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
        arrow.CustomEndCap = New AdjustableArrowCap(4, 4)
        For Each arc As PNMLArc In doc.Objects.OfType(Of PNMLArc)()
          If arc.Source Is Nothing OrElse arc.Target Is Nothing Then Continue For
          Dim a As PointF = arc.Source.Position, b As PointF = arc.Target.Position
          Dim length As Double = Math.Sqrt((b.X - a.X) ^ 2 + (b.Y - a.Y) ^ 2)
          If length <= 2 * radius Then Continue For
          ' The line runs from border to border, so the arrowhead touches the target.
          Dim dx As Single = (b.X - a.X) / length * radius, dy As Single = (b.Y - a.Y) / length * radius
          g.DrawLine(arrow, a.X + dx, a.Y + dy, b.X - dx, b.Y - dy)
          If arc.Weight > 1 Then g.DrawString(arc.Weight.ToString, font, Brushes.Black, (a.X + b.X) / 2, (a.Y + b.Y) / 2)
        Next
        For Each node As PNMLObject In nodes(doc)
          Dim p As PointF = node.Position
          Dim box As New RectangleF(p.X - radius, p.Y - radius, 2 * radius, 2 * radius)
          ' A reference node is drawn as the node it refers to, with a dashed border.
          pen.DashStyle = If(TypeOf node Is PNMLReference, DashStyle.Dash, DashStyle.Solid)
          Dim drawn As PNMLObject = PNMLDocument.Deref(node)
          If TypeOf drawn Is PNMLPlace Then
            g.FillEllipse(Brushes.White, box)
            g.DrawEllipse(pen, box)
            Dim tokens As Integer = DirectCast(drawn, PNMLPlace).Marking.Count
            If tokens > 0 Then g.DrawString(tokens.ToString, font, Brushes.Black, box, centred)
          Else
            g.FillRectangle(Brushes.White, box)
            g.DrawRectangle(pen, box.X, box.Y, box.Width, box.Height)
          End If
          If node.Name <> "" Then g.DrawString(node.Name, font, Brushes.Black, p.X, p.Y + radius + 8, centred)
        Next
      End Using
    End Sub

#End Region

  End Class

  Public Class Utilities

    ''' <summary>
    ''' System.Drawing's format for a file extension such as ".png"; any other extension throws.
    ''' </summary>
    Public Shared Function ImageFormat(ByVal extension As String) As Imaging.ImageFormat
      Select Case extension.ToLower
        Case ".bmp" : Return Imaging.ImageFormat.Bmp
        Case ".gif" : Return Imaging.ImageFormat.Gif
        Case ".jpg", ".jpeg" : Return Imaging.ImageFormat.Jpeg
        Case ".png" : Return Imaging.ImageFormat.Png
        Case ".tif", ".tiff" : Return Imaging.ImageFormat.Tiff
        Case ".ico" : Return Imaging.ImageFormat.Icon
        Case ".emf" : Return Imaging.ImageFormat.Emf
        Case ".wmf" : Return Imaging.ImageFormat.Wmf
        Case ".exif" : Return Imaging.ImageFormat.Exif
        Case Else
          Throw New ArgumentException("no image format is known for the extension " & extension)
      End Select
    End Function

  End Class

End Namespace
