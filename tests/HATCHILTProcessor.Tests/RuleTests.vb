''' <summary>
''' The rules the jobs rest on: machine ids, layer and entity filters, splitting and face tracing,
''' islands and the safe grid proposal.
''' </summary>
Public Class RuleTests

    <Fact>
    Sub MachineId_IsUpperCaseAlphanumericsGroupedByFour()
        Dim f As New Form1()
        Assert.Equal("AB12-CD3", Run(f, "NormalizeMachineId", "ab-12cd 3"))
        ' Nothing usable left: a hash of the machine name stands in.
        Assert.Matches("^([0-9A-F]{4}-){4}[0-9A-F]{4}$", CStr(Run(f, "NormalizeMachineId", "-- ")))
    End Sub

    Private Shared Function Px(seg As Object, ends As String, axis As String) As Double
        Dim p As Object = seg.GetType().GetField(ends).GetValue(seg)
        Return CDbl(p.GetType().GetField(axis).GetValue(p))
    End Function

    ''' <summary>
    ''' Every entity type on two layers: each check box lets in only its own type, read with the
    ''' right coordinates, and nothing on the boundary layer counts as drawing.
    ''' </summary>
    <Fact>
    Sub EntityFilters_EachCheckBoxTakesOnlyItsOwnTypeFromEveryOtherLayer()
        Dim input As String = Drawing(Square(),
            Ln("A", 1, 1, 2, 2), Ln("boundary", 1, 9, 9, 9),
            Poly("B", False, 3, 1, 4, 1, 4, 2),
            Circ("A", 5, 5, 1),
            Pairs(0, "ARC", 8, "B", 10, 5, 20, 5, 40, 2, 50, 0, 51, 90),
            Pairs(0, "ELLIPSE", 8, "A", 10, 5, 20, 5, 11, 0, 21, 3, 40, 0.5),
            Pairs(0, "SPLINE", 8, "B", 10, 1, 20, 8, 10, 2, 20, 7, 10, 3, 20, 8, 11, 1, 21, 6, 11, 3, 21, 6))
        Dim expected As New Dictionary(Of String, Double()) From {
            {"chkLines", {1, 1, 1, 2, 2}},
            {"chkPolylines", {2, 3, 1, 4, 2}},
            {"chkCircles", {8, 4, 4, 6, 6}},
            {"chkArcs", {8, 5, 5, 7, 7}},
            {"chkEllipses", {8, 3.5, 2, 6.5, 8}},
            {"chkSplines", {1, 1, 6, 3, 6}}
        }
        Dim f As Form1 = NewForm()
        Dim doc = netDxf.DxfDocument.Load(input)
        Dim boundaries As Object = Run(f, "ExtractBoundaryPolygons", doc, "BOUNDARY", 8)

        For Each only In expected
            For Each name In expected.Keys
                Check(f, name).Checked = (name = only.Key)
            Next
            Dim segs = SegList()
            Run(f, "ExtractDrawingSegments", doc, "BOUNDARY", boundaries, segs, 8)
            ' A closed curve's last point meets its first; the zero-length closing piece is dropped
            ' later with the other tiny segments.
            Dim all = segs.Cast(Of Object)().Where(Function(s) Math.Abs(Px(s, "A", "X") - Px(s, "B", "X")) + Math.Abs(Px(s, "A", "Y") - Px(s, "B", "Y")) > 0.000000001).ToList()
            Dim xs = all.SelectMany(Function(s) {Px(s, "A", "X"), Px(s, "B", "X")}).ToList()
            Dim ys = all.SelectMany(Function(s) {Px(s, "A", "Y"), Px(s, "B", "Y")}).ToList()

            Assert.Equal(only.Value, {all.Count, Math.Round(xs.Min(), 9), Math.Round(ys.Min(), 9), Math.Round(xs.Max(), 9), Math.Round(ys.Max(), 9)})
        Next
    End Sub

    <Fact>
    Sub InsideOnly_LeavesOutCellsOutsideTheBoundaryUnlessSwitchedOff()
        Dim f As Form1 = NewForm()
        Dim input As String = Drawing(Square(), Poly("WALLS", True, 20, 0, 30, 0, 30, 10, 20, 10))
        Assert.Single(Hatches(Process(f, input)))

        Check(f, "chkOnlyInsideBoundary").Checked = False
        Assert.Equal(2, Hatches(Process(f, input)).Count)
    End Sub

    <Fact>
    Sub Splitting_CrossingDividersMeetInANodeAndGiveFourCells()
        Dim f As Form1 = NewForm()
        Dim found = Hatches(Process(f, Drawing(Square(), Ln("WALLS", 5, 0, 5, 10), Ln("WALLS", 0, 5, 10, 5))))

        Assert.Equal({25.0, 25.0, 25.0, 25.0}, found.Select(Function(h) Math.Round(h.Area(), 6)))
    End Sub

    ''' <summary>
    ''' Circles of radius 3 and 1 nested in the square: each ring is hatched with its child cut
    ''' out, and the innermost circle on its own.
    ''' </summary>
    <Fact>
    Sub Islands_NestedCellsAreHatchedAsRingsWithoutOverlap()
        Dim f As Form1 = NewForm()
        Dim found = Hatches(Process(f, Drawing(Square(), Circ("WALLS", 5, 5, 3), Circ("WALLS", 5, 5, 1))))

        Dim gon As Double = 12 * Math.Sin(Math.PI / 12)
        Dim areas = found.Select(Function(h) Math.Round(h.Area(), 6)).OrderBy(Function(a) a).ToList()
        Assert.Equal({Math.Round(gon, 6), Math.Round(8 * gon, 6), Math.Round(100 - 9 * gon, 6)}, areas)
        Assert.Contains("Top-level island groups: 1", LogText(f))
    End Sub

    <Fact>
    Sub SafeGrid_ProposesACoarserGridOnlyForManySegmentsOverALargeExtent()
        Dim f As New Form1()
        Dim segs = SegList()
        For i As Integer = 0 To 4999
            segs.Add(Seg(0.3 * i, 0, 0.3 * i, 1))
        Next
        ' 5000 segments over an extent of 1499.7: below the count threshold.
        Assert.Equal(2.0, CDbl(Run(f, "EstimateSafeGridSize", segs, 2.0)))

        segs.Add(Seg(0, 0, 0, 1))
        Assert.Equal(1499.7 / 500.0, CDbl(Run(f, "EstimateSafeGridSize", segs, 2.0)), 9)
        Assert.Equal(4.0, CDbl(Run(f, "EstimateSafeGridSize", segs, 4.0)))
    End Sub

End Class
