' Stand-in for the netDxf library, which no registry here serves: an ASCII DXF reader and an R2000
' writer for the entities in Entities.vb. Reading takes the LAYER table and the LINE, LWPOLYLINE,
' CIRCLE, ARC, ELLIPSE and SPLINE entities of the ENTITIES section; everything else is skipped.

Public Class EntityCollection
    Friend ReadOnly Items As New List(Of EntityObject)

    Public Sub Add(entity As EntityObject)
        Items.Add(entity)
    End Sub

    Public ReadOnly Property Lines As IEnumerable(Of Line)
        Get
            Return Items.OfType(Of Line)()
        End Get
    End Property

    Public ReadOnly Property Polylines2D As IEnumerable(Of Polyline2D)
        Get
            Return Items.OfType(Of Polyline2D)()
        End Get
    End Property

    Public ReadOnly Property Circles As IEnumerable(Of Circle)
        Get
            Return Items.OfType(Of Circle)()
        End Get
    End Property

    Public ReadOnly Property Arcs As IEnumerable(Of Arc)
        Get
            Return Items.OfType(Of Arc)()
        End Get
    End Property

    Public ReadOnly Property Ellipses As IEnumerable(Of Ellipse)
        Get
            Return Items.OfType(Of Ellipse)()
        End Get
    End Property

    Public ReadOnly Property Splines As IEnumerable(Of Spline)
        Get
            Return Items.OfType(Of Spline)()
        End Get
    End Property
End Class

''' <summary>
''' Layer names compare without case, as in DXF.
''' </summary>
Public Class LayerCollection
    Friend ReadOnly Items As New Dictionary(Of String, Layer)(StringComparer.OrdinalIgnoreCase)

    Public Function Contains(name As String) As Boolean
        Return Items.ContainsKey(name)
    End Function

    Public Sub Add(layer As Layer)
        Items(layer.Name) = layer
    End Sub

    Default Public ReadOnly Property Item(name As String) As Layer
        Get
            ' A name not in the table throws KeyNotFoundException here, unlike netDxf, whose layer
            ' indexer returns Nothing for an unknown name.
            Return Items(name)
        End Get
    End Property
End Class

Public Class DxfDocument
    Public ReadOnly Property Entities As New EntityCollection()
    Public ReadOnly Property Layers As New LayerCollection()

    Public Sub New()
        Layers.Add(New Layer("0"))
    End Sub

    ''' <summary>
    ''' Returns Nothing for a file that is not a readable ASCII DXF.
    ''' </summary>
    Public Shared Function Load(path As String) As DxfDocument
        Try
            Dim lines As String() = File.ReadAllText(path).Replace(vbCr, "").Split(ChrW(10))
            Dim records As New List(Of List(Of KeyValuePair(Of Integer, String)))

            For i As Integer = 0 To lines.Length - 2 Step 2
                Dim code As Integer = Integer.Parse(lines(i).Trim(), CultureInfo.InvariantCulture)
                If code = 999 Then Continue For
                If code = 0 Then records.Add(New List(Of KeyValuePair(Of Integer, String)))
                If records.Count = 0 Then Return Nothing
                records(records.Count - 1).Add(New KeyValuePair(Of Integer, String)(code, lines(i + 1).Trim()))
            Next

            If records.Count = 0 OrElse records(0)(0).Value <> "SECTION" Then Return Nothing

            Dim doc As New DxfDocument()
            Dim section As String = ""

            For Each r As List(Of KeyValuePair(Of Integer, String)) In records
                Dim kind As String = r(0).Value
                If kind = "SECTION" Then section = Text(r, 2, "")
                If kind = "ENDSEC" Then section = ""

                If section = "TABLES" AndAlso kind = "LAYER" Then
                    Dim name As String = Text(r, 2, "0")
                    If Not doc.Layers.Contains(name) Then doc.Layers.Add(New Layer(name))
                End If

                If section = "ENTITIES" Then
                    Dim e As EntityObject = ReadEntity(kind, r)
                    If e Is Nothing Then Continue For

                    Dim layerName As String = Text(r, 8, "0")
                    If Not doc.Layers.Contains(layerName) Then doc.Layers.Add(New Layer(layerName))
                    e.Layer = doc.Layers(layerName)
                    doc.Entities.Add(e)
                End If
            Next

            Return doc
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared Function ReadEntity(kind As String, r As List(Of KeyValuePair(Of Integer, String))) As EntityObject
        Select Case kind
            Case "LINE"
                Return New Line() With {.StartPoint = Point(r, 10), .EndPoint = Point(r, 11)}
            Case "LWPOLYLINE"
                Dim pl As New Polyline2D() With {.IsClosed = (CInt(Number(r, 70)) And 1) = 1}
                ' Vertex bulges (code 42) and widths are not read, so arc segments of a polyline
                ' come back straight, while netDxf keeps the bulge on each vertex.
                For Each v As Vector2 In Points(r, 10)
                    pl.Vertexes.Add(New Polyline2DVertex(v.X, v.Y))
                Next
                Return pl
            Case "CIRCLE"
                Return New Circle() With {.Center = Point(r, 10), .Radius = Number(r, 40)}
            Case "ARC"
                Return New Arc() With {.Center = Point(r, 10), .Radius = Number(r, 40), .StartAngle = Number(r, 50), .EndAngle = Number(r, 51)}
            Case "ELLIPSE"
                Dim major As Vector2 = Point(r, 11)
                Dim length As Double = 2.0 * Math.Sqrt(major.X * major.X + major.Y * major.Y)
                ' Start and end parameters (codes 41 and 42) are not read, so every ellipse loads
                ' as a full one, while netDxf keeps its start and end angles.
                Return New Ellipse() With {.Center = Point(r, 10), .MajorAxis = length, .MinorAxis = Number(r, 40) * length,
                    .Rotation = Math.Atan2(major.Y, major.X) * 180.0 / Math.PI}
            Case "SPLINE"
                ' Degree, knots and weights are not read and only control and fit points come
                ' back, while netDxf keeps all of them on the spline.
                Dim sp As New Spline()
                sp.ControlPoints.AddRange(Points(r, 10))
                sp.FitPoints.AddRange(Points(r, 11))
                Return sp
        End Select

        Return Nothing
    End Function

    Private Shared Function Text(r As List(Of KeyValuePair(Of Integer, String)), code As Integer, fallback As String) As String
        For Each p As KeyValuePair(Of Integer, String) In r
            If p.Key = code Then Return p.Value
        Next
        Return fallback
    End Function

    Private Shared Function Number(r As List(Of KeyValuePair(Of Integer, String)), code As Integer) As Double
        Return Double.Parse(Text(r, code, "0"), NumberStyles.Float, CultureInfo.InvariantCulture)
    End Function

    Private Shared Function Point(r As List(Of KeyValuePair(Of Integer, String)), xCode As Integer) As Vector2
        Return New Vector2(Number(r, xCode), Number(r, xCode + 10))
    End Function

    ''' <summary>
    ''' Every xCode value starts a point and the next yCode value (xCode + 10) gives its Y.
    ''' </summary>
    Private Shared Function Points(r As List(Of KeyValuePair(Of Integer, String)), xCode As Integer) As List(Of Vector2)
        Dim xs As New List(Of Double)
        Dim ys As New List(Of Double)

        For Each p As KeyValuePair(Of Integer, String) In r
            Dim v As Double
            If p.Key = xCode OrElse p.Key = xCode + 10 Then v = Double.Parse(p.Value, NumberStyles.Float, CultureInfo.InvariantCulture)
            If p.Key = xCode Then xs.Add(v)
            If p.Key = xCode + 10 AndAlso ys.Count < xs.Count Then ys.Add(v)
        Next

        Return xs.Take(ys.Count).Select(Function(x, i) New Vector2(x, ys(i))).ToList()
    End Function

    ''' <summary>
    ''' Writes an R2000 ASCII DXF with every layer and entity of the document.
    ''' </summary>
    Public Sub Save(path As String)
        Dim body As New DxfWriter()

        body.Pair(0, "SECTION")
        body.Pair(2, "TABLES")
        body.Pair(0, "TABLE")
        body.Pair(2, "LAYER")
        body.Handle()
        body.Pair(100, "AcDbSymbolTable")
        body.Pair(70, Layers.Items.Count)
        For Each l As Layer In Layers.Items.Values
            body.Pair(0, "LAYER")
            body.Handle()
            body.Pair(100, "AcDbSymbolTableRecord")
            body.Pair(100, "AcDbLayerTableRecord")
            body.Pair(2, l.Name)
            body.Pair(70, 0)
            body.Pair(62, 7)
        Next
        body.Pair(0, "ENDTAB")
        body.Pair(0, "ENDSEC")

        body.Pair(0, "SECTION")
        body.Pair(2, "ENTITIES")
        For Each e As EntityObject In Entities.Items
            WriteEntity(body, e)
        Next
        body.Pair(0, "ENDSEC")
        body.Pair(0, "EOF")

        Dim head As New DxfWriter()
        head.Pair(0, "SECTION")
        head.Pair(2, "HEADER")
        head.Pair(9, "$ACADVER")
        head.Pair(1, "AC1015")
        head.Pair(9, "$HANDSEED")
        head.Pair(5, (body.NextHandle + 1).ToString("X"))
        head.Pair(0, "ENDSEC")

        File.WriteAllText(path, head.Output.ToString() & body.Output.ToString())
    End Sub

    Private Sub WriteEntity(w As DxfWriter, e As EntityObject)
        Dim kind As String = e.GetType().Name.ToUpperInvariant()
        If TypeOf e Is Polyline2D Then kind = "LWPOLYLINE"

        w.Pair(0, kind)
        w.Handle()
        w.Pair(100, "AcDbEntity")
        w.Pair(8, If(e.Layer Is Nothing, "0", e.Layer.Name))
        If e.Color IsNot Nothing Then w.Pair(420, e.Color.Rgb)

        If TypeOf e Is Line Then
            Dim ln As Line = DirectCast(e, Line)
            w.Pair(100, "AcDbLine")
            w.Point(10, ln.StartPoint)
            w.Point(11, ln.EndPoint)

        ElseIf TypeOf e Is Polyline2D Then
            Dim pl As Polyline2D = DirectCast(e, Polyline2D)
            w.Pair(100, "AcDbPolyline")
            w.Pair(90, pl.Vertexes.Count)
            w.Pair(70, If(pl.IsClosed, 1, 0))
            For Each v As Polyline2DVertex In pl.Vertexes
                w.Pair(10, v.Position.X)
                w.Pair(20, v.Position.Y)
            Next

        ElseIf TypeOf e Is Circle Then
            Dim c As Circle = DirectCast(e, Circle)
            w.Pair(100, "AcDbCircle")
            w.Point(10, c.Center)
            w.Pair(40, c.Radius)

        ElseIf TypeOf e Is Arc Then
            Dim a As Arc = DirectCast(e, Arc)
            w.Pair(100, "AcDbCircle")
            w.Point(10, a.Center)
            w.Pair(40, a.Radius)
            w.Pair(100, "AcDbArc")
            w.Pair(50, a.StartAngle)
            w.Pair(51, a.EndAngle)

        ElseIf TypeOf e Is Ellipse Then
            Dim el As Ellipse = DirectCast(e, Ellipse)
            w.Pair(100, "AcDbEllipse")
            w.Point(10, el.Center)
            Dim angle As Double = el.Rotation * Math.PI / 180.0
            w.Point(11, New Vector2(0.5 * el.MajorAxis * Math.Cos(angle), 0.5 * el.MajorAxis * Math.Sin(angle)))
            w.Pair(40, el.MinorAxis / el.MajorAxis)
            w.Pair(41, 0.0)
            ' A full ellipse from 0 to 2π is always written, because this stub's Ellipse has no
            ' start or end angle, unlike netDxf's.
            w.Pair(42, 2.0 * Math.PI)

        ElseIf TypeOf e Is Spline Then
            Dim sp As Spline = DirectCast(e, Spline)
            w.Pair(100, "AcDbSpline")
            ' Control points get a clamped uniform knot vector of a degree they can carry.
            Dim n As Integer = sp.ControlPoints.Count
            Dim degree As Integer = If(n = 0, 3, Math.Min(3, n - 1))
            Dim knots As Integer = If(n = 0, 0, n + degree + 1)
            w.Pair(70, 8)
            w.Pair(71, degree)
            w.Pair(72, knots)
            w.Pair(73, n)
            w.Pair(74, sp.FitPoints.Count)
            For k As Integer = 0 To knots - 1
                ' The knots are computed here rather than taken from the spline as netDxf does.
                ' For example, 4 control points give degree 3 and the knots 0,0,0,0,1,1,1,1.
                w.Pair(40, Math.Min(1.0, Math.Max(0.0, (k - degree) / CDbl(n - degree))))
            Next
            For Each p As Vector2 In sp.ControlPoints
                w.Point(10, p)
            Next
            For Each p As Vector2 In sp.FitPoints
                w.Point(11, p)
            Next

        ElseIf TypeOf e Is Hatch Then
            Dim h As Hatch = DirectCast(e, Hatch)
            w.Pair(100, "AcDbHatch")
            w.Point(10, New Vector2(0, 0))
            w.Pair(210, 0.0)
            w.Pair(220, 0.0)
            w.Pair(230, 1.0)
            w.Pair(2, h.Pattern.Name)
            w.Pair(70, If(h.Pattern Is HatchPattern.Solid, 1, 0))
            w.Pair(71, If(h.Associative, 1, 0))
            ' Only Polyline2D edges become boundary loops. Lines, arcs and other edge types in a
            ' boundary path are dropped, whereas netDxf writes every edge type.
            Dim loops As List(Of Polyline2D) = h.BoundaryPaths.SelectMany(Function(b) b.Edges.OfType(Of Polyline2D)()).ToList()
            w.Pair(91, loops.Count)
            For Each pl As Polyline2D In loops
                w.Pair(92, 2)
                w.Pair(72, 0)
                w.Pair(73, 1)
                w.Pair(93, pl.Vertexes.Count)
                For Each v As Polyline2DVertex In pl.Vertexes
                    w.Pair(10, v.Position.X)
                    w.Pair(20, v.Position.Y)
                Next
                w.Pair(97, 0)
            Next
            w.Pair(75, 0)
            w.Pair(76, 1)
            w.Pair(98, 0)
        End If
    End Sub

    Private Class DxfWriter
        Public ReadOnly Output As New System.Text.StringBuilder()
        Public NextHandle As Integer = 16

        Public Sub Pair(code As Integer, value As Object)
            Output.Append(code.ToString(CultureInfo.InvariantCulture)).Append(vbLf)
            Output.Append(Convert.ToString(value, CultureInfo.InvariantCulture)).Append(vbLf)
        End Sub

        Public Sub Point(xCode As Integer, v As Vector2)
            Pair(xCode, v.X)
            Pair(xCode + 10, v.Y)
            Pair(xCode + 20, 0.0)
        End Sub

        Public Sub Handle()
            NextHandle += 1
            Pair(5, NextHandle.ToString("X"))
        End Sub
    End Class
End Class
