''' <summary>
''' One test a job of the form, through Form1's own handlers and ProcessDxf as RunClick calls it
''' once the licence is in force.
''' </summary>
Public Class JobTests

    <Fact>
    Sub Start_BuildsPanelsButtonsProgressLogAndLicenceLabel()
        Dim f As New Form1()
        Dim all As New List(Of Control)
        ' This walks every nested control breadth-first, because group boxes and buttons sit
        ' inside other containers. Assert.Equal compares sequences in order, so the expected texts
        ' must follow the order this walk meets them.
        Dim queue As New Queue(Of Control)(f.Controls.Cast(Of Control)())
        While queue.Count > 0
            Dim c As Control = queue.Dequeue()
            all.Add(c)
            For Each child As Control In c.Controls
                queue.Enqueue(child)
            Next
        End While

        Assert.Equal({"Layers", "Calibration / Speed", "Input Geometry", "Output"}, all.OfType(Of GroupBox)().Select(Function(g) g.Text))
        Assert.Equal({"BROWSE", "RUN PROCESS", "CANCEL", "AUTO CALIBRATE", "DEFAULTS", "CLOSE"}, all.OfType(Of Button)().Select(Function(b) b.Text))
        Assert.Single(all.OfType(Of ProgressBar)())
        Assert.True(Box(f, "txtLog").Multiline)
        Assert.Equal("Licence: NOT CHECKED", DirectCast(Field(f, "lblLicenseStatus"), Label).Text)
    End Sub

    <Fact>
    Sub Licence_NoStoredKeyAndWrongOrEmptyKeysAreRefused()
        Dim f As New Form1()
        Dim machineId As String = CStr(Run(f, "GetMachineId"))

        ' The id must be four upper-case letters or digits, followed by dash-separated groups of
        ' one to four.
        Assert.Matches("^[0-9A-Z]{4}(-[0-9A-Z]{1,4})*$", machineId)
        ' The test expects no stored key to be present on the machine where it runs.
        Assert.False(CBool(Run(f, "CheckStoredLicense")))
        Assert.False(CBool(Run(f, "ValidateLicenseKey", machineId, "")))
        ' A key that is well formed but wrong for this machine id must be refused.
        Assert.False(CBool(Run(f, "ValidateLicenseKey", machineId, "0123-4567-89AB-CDEF-0123-4567-89AB-CDEF")))
        ' A missing machine id must be refused even with a 32-character hex key.
        Assert.False(CBool(Run(f, "ValidateLicenseKey", "", "0123456789ABCDEF0123456789ABCDEF")))
    End Sub

    <Fact>
    Sub AutoCalibrate_FillsParametersFromTheBoundary()
        Dim f As Form1 = NewForm()
        ' The 10 by 10 square on BOUNDARY gives calibration a boundary to size from, and the wall
        ' line is extra drawing.
        Box(f, "txtInput").Text = Drawing(Square(), Ln("WALLS", 5, 0, 5, 10))

        Click(f, "AutoCalibrateClick")

        Assert.Equal("0.001", Box(f, "txtTolerance").Text)
        Assert.Equal("0.00001", Box(f, "txtMinimumArea").Text)
        Assert.Equal("48", Box(f, "txtCurveSegments").Text)
        Assert.Equal("0.05", Box(f, "txtSpatialGrid").Text)
        Assert.Equal("0.125", Box(f, "txtSplitterReach").Text)
        Assert.Contains("Splitter reach: 0.125", LogText(f))
    End Sub

    <Fact>
    Sub AutoCalibrate_FallsBackToTheDrawingExtentAndRejectsANonDxfFile()
        Dim f As Form1 = NewForm()
        ' These two lines span 20 by 5 and there is no BOUNDARY polyline, so calibration has to
        ' use the drawing's own extent and log the fallback message.
        Box(f, "txtInput").Text = Drawing(Ln("WALLS", 0, 0, 20, 0), Ln("WALLS", 0, 0, 0, 5))
        Click(f, "AutoCalibrateClick")

        Assert.Contains("No BOUNDARY polyline found. Calibration uses drawing geometry fallback.", LogText(f))
        Assert.Equal("0.05714286", Box(f, "txtSpatialGrid").Text)
        Assert.Equal("0.14285714", Box(f, "txtSplitterReach").Text)

        ' Drawing() with no entities only creates the file. Overwriting it with plain text gives a
        ' file that cannot be loaded as DXF.
        Dim notDxf As String = Drawing()
        File.WriteAllText(notDxf, "just some text")
        Box(f, "txtInput").Text = notDxf
        Click(f, "AutoCalibrateClick")
        Assert.Contains("Failed to load DXF for calibration.", LogText(f))
    End Sub

    <Fact>
    Sub Defaults_RestoreEveryFirstValue()
        Dim f As New Form1()
        Dim firstTexts = {"txtBoundaryLayer", "txtHatchLayer", "txtTolerance", "txtMinimumArea", "txtCurveSegments", "txtSpatialGrid", "txtSplitterReach"}.ToDictionary(Function(n) n, Function(n) Box(f, n).Text)
        ' Every CheckBox field is collected by reflection, so a check box added to the form is
        ' also covered. The count assert below pins the total at 13.
        Dim checks = GetType(Form1).GetFields(BindingFlags.Instance Or BindingFlags.NonPublic).Where(Function(x) x.FieldType Is GetType(CheckBox)).Select(Function(x) DirectCast(x.GetValue(f), CheckBox)).ToList()
        Dim firstColor As Color = DirectCast(Field(f, "pnlColor"), Panel).BackColor

        For Each name In firstTexts.Keys
            Box(f, name).Text = "changed"
        Next
        ' Both the HatchColor field and the colour panel are changed, because DefaultsClick must
        ' restore each of them separately.
        checks.ForEach(Sub(c) c.Checked = False)
        SetField(f, "HatchColor", Color.Red)
        DirectCast(Field(f, "pnlColor"), Panel).BackColor = Color.Red

        Click(f, "DefaultsClick")

        For Each kv In firstTexts
            Assert.Equal(kv.Value, Box(f, kv.Key).Text)
        Next
        Assert.Equal(13, checks.Count)
        Assert.All(checks, Sub(c) Assert.True(c.Checked))
        Assert.Equal(firstColor, DirectCast(Field(f, "pnlColor"), Panel).BackColor)
        Assert.Equal(firstColor, DirectCast(Field(f, "HatchColor"), Color))
    End Sub

    <Fact>
    Sub RunProcess_WritesOneSolidHatchPerCellWithOutlinesBesideTheInput()
        Dim f As Form1 = NewForm()
        Box(f, "txtHatchLayer").Text = "FILL"
        SetField(f, "HatchColor", Color.FromArgb(10, 20, 30))
        ' The square split by a wall at x = 5 gives two 5 by 10 cells, each with area 50.
        Dim output As String = Process(f, Drawing(Square(), Ln("WALLS", 5, 0, 5, 10)))

        Dim found = Hatches(output)
        Assert.Equal(2, found.Count)
        Assert.All(found, Sub(h)
                                Assert.Equal("FILL", h.Layer)
                                ' &HA141E is RGB(10, 20, 30) packed as 10*65536 + 20*256 + 30 =
                                ' 660510, read from code 420.
                                Assert.Equal(&HA141E, h.Rgb)
                                Assert.Equal(50.0, h.Area(), 6)
                            End Sub)
        Assert.Contains("Created hatches: 2", LogText(f))

        ' Reloading the output shows that the wall line survives, that two closed outlines are
        ' added on FILL, and that the one boundary polyline stays on BOUNDARY.
        Dim doc = netDxf.DxfDocument.Load(output)
        Assert.True(doc.Layers.Contains("FILL"))
        Assert.Single(doc.Entities.Lines)
        Assert.Equal(2, doc.Entities.Polylines2D.Count(Function(p) p.Layer.Name = "FILL" AndAlso p.IsClosed))
        Assert.Single(doc.Entities.Polylines2D.Where(Function(p) p.Layer.Name = "BOUNDARY"))

        ' With this box cleared, a second run must add no polylines on the hatch layer.
        Check(f, "chkKeepBoundaryPolylines").Checked = False
        doc = netDxf.DxfDocument.Load(Process(f, Drawing(Square(), Ln("WALLS", 5, 0, 5, 10))))
        Assert.Empty(doc.Entities.Polylines2D.Where(Function(p) p.Layer.Name = "FILL"))
    End Sub

    <Fact>
    Sub RunProcess_CircleInsideTheSquareBecomesAHole()
        Dim f As Form1 = NewForm()
        Dim found = Hatches(Process(f, Drawing(Square(), Circ("WALLS", 5, 5, 2))))

        ' 24 curve segments: the circle is a 24-gon of area 12 * 4 * sin(15 degrees).
        Dim circleArea As Double = 48 * Math.Sin(Math.PI / 12)
        ' One hatch is the square with the 24-gon cut out and the other is the 24-gon itself.
        Assert.Equal(2, found.Count)
        Assert.Contains(found, Function(h) Math.Abs(h.Area() - (100 - circleArea)) < 0.000001)
        Assert.Contains(found, Function(h) Math.Abs(h.Area() - circleArea) < 0.000001)
    End Sub

    <Fact>
    Sub RunProcess_ClosesTheGapOfADividerStoppingShortWithinSplitterReach()
        Dim f As Form1 = NewForm()
        ' The wall stops 0.2 short of the top edge. With the default reach the gap is bridged,
        ' which gives two cells of 50 each.
        Dim found = Hatches(Process(f, Drawing(Square(), Ln("WALLS", 5, 0, 5, 9.8))))
        Assert.Equal({50.0, 50.0}, found.Select(Function(h) Math.Round(h.Area(), 6)))

        ' A reach of 0.1 is shorter than the 0.2 gap, so the wall stays open and only the
        ' undivided square is hatched.
        Box(f, "txtSplitterReach").Text = "0.1"
        found = Hatches(Process(f, Drawing(Square(), Ln("WALLS", 5, 0, 5, 9.8))))
        Assert.Single(found)
    End Sub

    <Fact>
    Sub RunProcess_LogsAndWritesNothingWithoutBoundaryOrReadableDxf()
        Dim f As Form1 = NewForm()
        ' A closed square on layer OTHER is not on the boundary layer, so no boundary is found and
        ' no output file appears.
        Dim input As String = Drawing(Poly("OTHER", True, 0, 0, 10, 0, 10, 10, 0, 10))
        Dim output As String = Process(f, input)
        Assert.Contains("No closed boundary polygon found on layer: BOUNDARY", LogText(f))
        Assert.False(File.Exists(output))

        ' This reuses the same input path, so the output still being absent after the load failure
        ' shows that this run wrote nothing either.
        File.WriteAllText(input, "not a drawing")
        Process(f, input)
        Assert.Contains("Failed to load DXF.", LogText(f))
        Assert.False(File.Exists(output))
    End Sub

    <Fact>
    Sub Cancel_StopsTheRunAtTheNextStageWithoutWritingAFile()
        Dim f As Form1 = NewForm()
        ' Cancel is clicked before the run starts.
        Click(f, "CancelClick")
        Dim output As String = Process(f, Drawing(Square(), Ln("WALLS", 5, 0, 5, 10)))

        Assert.Contains("Cancel requested...", LogText(f))
        ' Five raw segments are the square's four edges plus the wall. The run must get that far,
        ' log the cancel and stop before saving.
        Assert.Contains("Raw segments: 5", LogText(f))
        Assert.DoesNotContain("Saving DXF...", LogText(f))
        Assert.False(File.Exists(output))
    End Sub

End Class
