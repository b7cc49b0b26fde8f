' Turns closed regions of a DXF drawing into solid hatch entities and saves the result as a new
' "_HATCHED.dxf" file next to the input. RunClick hands ProcessDxf to a thread-pool thread. That
' thread reads its settings from the form through marshalling helpers, turns boundary polylines
' and drawing entities into straight segments, closes gaps, adds connector segments, splits every
' segment at its crossings and traces the faces of that planar graph. The faces are filtered,
' subdivided and re-polygonized, then nested by BuildIslandHierarchy and written out by
' AddCellHatchesRecursive. The worker and the UI share splitterReach, CancelRequested and
' HatchColor, and a registry-stored key tied to a machine id must validate before a run starts.
Imports System.IO
Imports System.Globalization
Imports netDxf
Imports netDxf.Entities
Imports netDxf.Tables
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Text

Public Class Form1

    ' =========================================================
    ' HATCHI LT
    ' Constraint Cut-Edge Edition
    '
    ' Main features:
    ' - Cut-Edge barrier topology for long internal divider cuts
    ' - BOUNDARY polylines are still used as hidden barriers for
    '   graph building, but are never exported as hatch paths
    ' - Dangling split endpoints are connected to nearest Cut-Edge/barrier
    ' - Adaptive splitter reach prevents unnecessary creation of
    '   small junction boxes in heavy layouts
    ' - Final cells are built from the denser topology graph and
    '   existing inner rejection logic remains active
    ' =========================================================

    Private ReadOnly UiFont As Font = New Font("Arial", 9, System.Drawing.FontStyle.Regular)
    Private ReadOnly UiFontBold As Font = New Font("Arial", 10, System.Drawing.FontStyle.Bold)
    Private ReadOnly TitleFont As Font = New Font("Arial", 18, System.Drawing.FontStyle.Bold)

    Private Const SecretSalt As String = "YOUR_LICENSE_SALT"
    ''' <summary>
    ''' Both license values live under this subkey of HKEY_CURRENT_USER. SaveLicense writes the key
    ''' and the machine id, but CheckStoredLicense reads back only the key and rebuilds the machine
    ''' id from GetMachineId on every check. Registry data copied to another machine therefore meets
    ''' a different expected key.
    ''' </summary>
    Private Const LicenseRegistryPath As String = "Software\HATCHI LT"
    Private Const LicenseRegistryValue As String = "LicenseKey"
    Private Const LicenseMachineValue As String = "MachineId"

    ''' <summary>
    ''' Cached outcome of the license check for this session. Once it is True, EnsureLicensed
    ''' returns at once without reading the registry or showing the activation dialog again.
    ''' </summary>
    Private LicenseValidated As Boolean = False

    ''' <summary>
    ''' Solid fill color for hatches. CreateHatchWithIslands converts it with AciColor.FromTrueColor
    ''' each time it builds a hatch, so the worker uses the current value rather than a copy taken
    ''' when the run started.
    ''' </summary>
    Private HatchColor As Color = Color.FromArgb(199, 199, 199)
    ''' <summary>
    ''' Set by the CANCEL button and reset by RunClick before each run. The worker polls it only
    ''' between stages, once per cell in LocalRePolygonizer and on every tenth island group while
    ''' hatching. A long stage therefore finishes before the request takes effect, and a run that
    ''' sees the flag returns before saving.
    ''' </summary>
    Private CancelRequested As Boolean = False

    ' Adaptive reach used by the smart splitter extension.
    Private splitterReach As Double = 0.5

    ''' <summary>
    ''' Node of the containment tree built by BuildIslandHierarchy. AreaValue (absolute area) and
    ''' CentroidValue (vertex average) are cached so the quadratic parent search does not recompute
    ''' them. Parent is the smallest strictly larger cell whose loop contains this cell's centroid,
    ''' and Children holds every cell that picked this one.
    ''' </summary>
    Private Class HatchCell
        Public BoundaryLoop As List(Of P2)
        Public AreaValue As Double
        Public CentroidValue As P2
        Public Parent As HatchCell = Nothing
        Public Children As New List(Of HatchCell)
    End Class

    ''' <summary>
    ''' Mutable reference-type point. The geometry code compares points by coordinates through Dist
    ''' or PKey with a tolerance, not by reference. Several segments or polygons may hold the same
    ''' P2 instance, and helpers that hand out independent loops, such as ClonePoly and
    ''' NormalizeLoopOrientation, build new points.
    ''' </summary>
    Private Class P2
        Public X As Double
        Public Y As Double

        Public Sub New(xv As Double, yv As Double)
            X = xv
            Y = yv
        End Sub
    End Class

    ''' <summary>
    ''' Value type holding two P2 references, so a copied Seg2 still shares its endpoints. Direction
    ''' matters to ParamOnSeg, to the ray extension and to the split-point sort.
    ''' RemoveTinyAndDuplicateSegments and SameSegment treat A→B and B→A as the same segment.
    ''' </summary>
    Private Structure Seg2
        Public A As P2
        Public B As P2

        Public Sub New(pa As P2, pb As P2)
            A = pa
            B = pb
        End Sub
    End Structure

    ''' <summary>
    ''' Builds a fixed-border window without a maximize box, creates all controls, then attaches
    ''' LicenseStartupCheck to Shown. The license check and any activation dialog therefore run once
    ''' the main window is on screen and can act as the dialog's owner.
    ''' </summary>
    Public Sub New()
        Me.Text = "HATCHI LT - Constraint Cut-Edge Edition"
        Me.Width = 980
        Me.Height = 790
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.BackColor = Color.FromArgb(224, 233, 235)

        BuildUi()

        AddHandler Me.Shown, AddressOf LicenseStartupCheck
    End Sub

    ''' <summary>
    ''' Places every control at absolute pixel positions. The panel builders assign the control
    ''' fields that the handlers and the worker read later, so BuildUi must finish before any of
    ''' them runs; the constructor ensures this by calling it before attaching Shown.
    ''' </summary>
    Private Sub BuildUi()
        Dim lblTitle As New Label() With {
            .Text = "HATCHI LT - CUT-EDGE TOPOLOGY",
            .Left = 24,
            .Top = 18,
            .Width = 650,
            .Height = 36,
            .Font = TitleFont,
            .ForeColor = Color.FromArgb(20, 70, 105)
        }
        Me.Controls.Add(lblTitle)

        ' Starts as NOT CHECKED. UpdateLicenseStatusLabel replaces the text and color once the
        ' startup check or an activation settles the state.
        lblLicenseStatus = New Label() With {
            .Text = "Licence: NOT CHECKED",
            .Left = 700,
            .Top = 24,
            .Width = 235,
            .Height = 24,
            .Font = UiFontBold,
            .TextAlign = ContentAlignment.MiddleRight,
            .ForeColor = Color.FromArgb(160, 90, 0)
        }
        Me.Controls.Add(lblLicenseStatus)

        Dim lblInput As New Label() With {
            .Text = "Input DXF:",
            .Left = 24,
            .Top = 76,
            .Width = 90,
            .Font = UiFont
        }
        Me.Controls.Add(lblInput)

        txtInput = New TextBox() With {
            .Left = 116,
            .Top = 72,
            .Width = 690,
            .Font = UiFont
        }
        Me.Controls.Add(txtInput)

        Dim btnBrowse As Button = MakeButton("BROWSE", 820, 70, 115, 28)
        AddHandler btnBrowse.Click, AddressOf BrowseClick
        Me.Controls.Add(btnBrowse)

        BuildLayerPanel()
        BuildCalibrationPanel()
        BuildInputPanel()
        BuildOutputPanel()
        BuildActionButtons()

        ' The range 0 to 100 matches the clamp in SetProgress. ProcessDxf reports fixed milestones
        ' at 5, 20, 35, 55 and 70, spreads the hatching stage over 70 to 95, and ends at 100.
        progress = New ProgressBar() With {
            .Left = 24,
            .Top = 585,
            .Width = 910,
            .Height = 24,
            .Minimum = 0,
            .Maximum = 100,
            .Value = 0
        }
        Me.Controls.Add(progress)

        ' Read-only, multi-line box that Log appends to. RunClick and AutoCalibrateClick clear it
        ' when they start.
        txtLog = New TextBox() With {
            .Left = 24,
            .Top = 622,
            .Width = 910,
            .Height = 125,
            .Multiline = True,
            .ScrollBars = ScrollBars.Vertical,
            .ReadOnly = True,
            .BackColor = Color.White,
            .Font = UiFont
        }
        Me.Controls.Add(txtLog)
    End Sub

    ''' <summary>
    ''' Shared flat style for the main buttons; MakeDialogButton repeats the same colors with a
    ''' fixed height of 38 for dialog buttons.
    ''' </summary>
    Private Function MakeButton(text As String, x As Integer, y As Integer, w As Integer, h As Integer) As Button
        Dim btn As New Button() With {
            .Text = text,
            .Left = x,
            .Top = y,
            .Width = w,
            .Height = h,
            .Font = UiFontBold,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.FromArgb(238, 242, 244),
            .ForeColor = Color.FromArgb(15, 55, 85)
        }
        btn.FlatAppearance.BorderColor = Color.FromArgb(90, 125, 145)
        Return btn
    End Function

    ''' <summary>
    ''' The boundary layer selects the closed polylines that define hatchable regions, and entities
    ''' on that layer are left out of drawing extraction. The hatch layer is created by EnsureLayer
    ''' if absent and receives every hatch and every kept boundary polyline.
    ''' </summary>
    Private Sub BuildLayerPanel()
        Dim g As New GroupBox() With {
            .Text = "Layers",
            .Left = 24,
            .Top = 122,
            .Width = 325,
            .Height = 125,
            .Font = UiFont,
            .BackColor = Color.FromArgb(232, 240, 242)
        }
        Me.Controls.Add(g)

        Dim lbl1 As New Label() With {.Text = "Boundary layer:", .Left = 16, .Top = 34, .Width = 130, .Font = UiFont}
        g.Controls.Add(lbl1)

        txtBoundaryLayer = New TextBox() With {
            .Left = 150,
            .Top = 30,
            .Width = 150,
            .Text = "BOUNDARY",
            .Font = UiFontBold
        }
        g.Controls.Add(txtBoundaryLayer)

        Dim lbl2 As New Label() With {.Text = "Hatch layer:", .Left = 16, .Top = 74, .Width = 130, .Font = UiFont}
        g.Controls.Add(lbl2)

        txtHatchLayer = New TextBox() With {
            .Left = 150,
            .Top = 70,
            .Width = 150,
            .Text = "HATCHI_SOLID_FILL",
            .Font = UiFontBold
        }
        g.Controls.Add(txtHatchLayer)
    End Sub

    ''' <summary>
    ''' These default texts must match DefaultsClick and the fallback strings ProcessDxf passes to
    ''' GetTextSafe. Otherwise a cleared box and a freshly opened form would run with different
    ''' settings.
    ''' </summary>
    Private Sub BuildCalibrationPanel()
        Dim g As New GroupBox() With {
            .Text = "Calibration / Speed",
            .Left = 24,
            .Top = 266,
            .Width = 325,
            .Height = 285,
            .Font = UiFont,
            .BackColor = Color.FromArgb(232, 240, 242)
        }
        Me.Controls.Add(g)

        ' Each call stores the new TextBox into the named field through the ByRef parameter, which
        ' is how the calibration fields get assigned.
        AddLabelAndBox(g, "Tolerance / gap close:", txtTolerance, "0.001", 22)
        AddLabelAndBox(g, "Minimum area:", txtMinimumArea, "0.00001", 62)
        AddLabelAndBox(g, "Curve segments:", txtCurveSegments, "24", 102)
        AddLabelAndBox(g, "Spatial grid size:", txtSpatialGrid, "2.0", 142)
        AddLabelAndBox(g, "Splitter reach:", txtSplitterReach, "0.50", 182)

        chkAggressiveGapClose = New CheckBox() With {
            .Text = "Aggressive snap-to-segment gap closing",
            .Left = 16,
            .Top = 222,
            .Width = 300,
            .Checked = True,
            .Font = UiFont
        }
        g.Controls.Add(chkAggressiveGapClose)

        chkReinforceJunctions = New CheckBox() With {
            .Text = "Reinforce divider junctions / mosaic split",
            .Left = 16,
            .Top = 248,
            .Width = 300,
            .Checked = True,
            .Font = UiFont
        }
        g.Controls.Add(chkReinforceJunctions)
    End Sub

    ''' <summary>
    ''' The ByRef box parameter lets a caller pass a form field and have it refer to the created
    ''' TextBox afterwards. The label sits 4 pixels lower than the box so their text lines up.
    ''' </summary>
    Private Sub AddLabelAndBox(parent As Control, text As String, ByRef box As TextBox, value As String, top As Integer)
        Dim lbl As New Label() With {.Text = text, .Left = 16, .Top = top + 4, .Width = 155, .Font = UiFont}
        parent.Controls.Add(lbl)

        box = New TextBox() With {
            .Left = 178,
            .Top = top,
            .Width = 90,
            .Text = value,
            .TextAlign = System.Windows.Forms.HorizontalAlignment.Center,
            .Font = UiFontBold
        }
        parent.Controls.Add(box)
    End Sub

    ''' <summary>
    ''' Each entity checkbox gates one branch of ExtractDrawingSegments. The "Only hatch cells
    ''' inside BOUNDARY" box is read by AddIfInside, FilterCells and AddSecondPassRescanCells;
    ''' unchecking it keeps segments and cells without testing them against the boundary polygons.
    ''' </summary>
    Private Sub BuildInputPanel()
        Dim g As New GroupBox() With {
            .Text = "Input Geometry",
            .Left = 380,
            .Top = 122,
            .Width = 345,
            .Height = 245,
            .Font = UiFont,
            .BackColor = Color.FromArgb(232, 240, 242)
        }
        Me.Controls.Add(g)

        chkLines = AddCheck(g, "Lines", 22, True)
        chkPolylines = AddCheck(g, "Polylines", 50, True)
        chkCircles = AddCheck(g, "Circles", 78, True)
        chkArcs = AddCheck(g, "Arcs", 106, True)
        chkEllipses = AddCheck(g, "Ellipses", 134, True)
        chkSplines = AddCheck(g, "Splines", 162, True)
        chkOnlyInsideBoundary = AddCheck(g, "Only hatch cells inside BOUNDARY", 202, True)
    End Sub

    Private Function AddCheck(parent As Control, text As String, top As Integer, checked As Boolean) As CheckBox
        Dim chk As New CheckBox() With {
            .Text = text,
            .Left = 16,
            .Top = top,
            .Width = 310,
            .Checked = checked,
            .Font = UiFont
        }
        parent.Controls.Add(chk)
        Return chk
    End Function

    ''' <summary>
    ''' Smart unit analysis gates FinalSubdivisionPass and SmartCellFilter, and the rescan box gates
    ''' AddSecondPassRescanCells. The keep-boundary box makes AddCellHatchesRecursive also add a
    ''' closed polyline copy of each hatched loop on the hatch layer.
    ''' </summary>
    Private Sub BuildOutputPanel()
        Dim g As New GroupBox() With {
            .Text = "Output",
            .Left = 380,
            .Top = 386,
            .Width = 345,
            .Height = 178,
            .Font = UiFont,
            .BackColor = Color.FromArgb(232, 240, 242)
        }
        Me.Controls.Add(g)

        chkKeepBoundaryPolylines = AddCheck(g, "Keep safe hatch boundary polylines", 28, True)
        chkSmartIsland = AddCheck(g, "Smart unit analysis / split by divider lines", 56, True)
        chkSecondPassRescan = AddCheck(g, "Second-pass rescan: fill remaining empty cells", 84, True)
        chkOpenAfterExport = AddCheck(g, "Offer to open exported DXF", 112, True)

        ' Color swatch that mirrors HatchColor. Clicking it runs ColorClick, and DefaultsClick
        ' resets both the field and this swatch together.
        pnlColor = New Panel() With {
            .Left = 16,
            .Top = 140,
            .Width = 110,
            .Height = 26,
            .BackColor = HatchColor,
            .BorderStyle = BorderStyle.FixedSingle
        }
        AddHandler pnlColor.Click, AddressOf ColorClick
        g.Controls.Add(pnlColor)

        Dim lblColor As New Label() With {
            .Text = "Click to change hatch color",
            .Left = 140,
            .Top = 144,
            .Width = 180,
            .Font = UiFont
        }
        g.Controls.Add(lblColor)
    End Sub

    ''' <summary>
    ''' All five buttons share one column at x 760. RUN is the only one whose handler involves the
    ''' license.
    ''' </summary>
    Private Sub BuildActionButtons()
        Dim btnRun As Button = MakeButton("RUN PROCESS", 760, 160, 175, 45)
        AddHandler btnRun.Click, AddressOf RunClick
        Me.Controls.Add(btnRun)

        Dim btnCancel As Button = MakeButton("CANCEL", 760, 220, 175, 40)
        AddHandler btnCancel.Click, AddressOf CancelClick
        Me.Controls.Add(btnCancel)

        Dim btnAutoCalibrate As Button = MakeButton("AUTO CALIBRATE", 760, 280, 175, 40)
        AddHandler btnAutoCalibrate.Click, AddressOf AutoCalibrateClick
        Me.Controls.Add(btnAutoCalibrate)

        Dim btnDefaults As Button = MakeButton("DEFAULTS", 760, 340, 175, 40)
        AddHandler btnDefaults.Click, AddressOf DefaultsClick
        Me.Controls.Add(btnDefaults)

        Dim btnClose As Button = MakeButton("CLOSE", 760, 400, 175, 40)
        AddHandler btnClose.Click, AddressOf CloseClick
        Me.Controls.Add(btnClose)
    End Sub

    Private Sub BrowseClick(sender As Object, e As EventArgs)
        Dim ofd As New OpenFileDialog() With {.Filter = "DXF files (*.dxf)|*.dxf"}
        If ofd.ShowDialog() = DialogResult.OK Then txtInput.Text = ofd.FileName
    End Sub

    ''' <summary>
    ''' Updates both HatchColor and the swatch. The worker reads HatchColor whenever it builds a
    ''' hatch, so a change made during a run applies to the hatches created after it.
    ''' </summary>
    Private Sub ColorClick(sender As Object, e As EventArgs)
        Dim cd As New ColorDialog() With {.Color = HatchColor}
        If cd.ShowDialog() = DialogResult.OK Then
            HatchColor = cd.Color
            pnlColor.BackColor = HatchColor
        End If
    End Sub

    ''' <summary>
    ''' Derives tolerance, minimum area, curve segments, grid size and splitter reach from the
    ''' boundary extent and the entity count, and writes them into the calibration boxes without
    ''' running the pipeline. It runs on the UI thread and needs no license. Boundary extraction
    ''' here always uses 24 curve segments, and when no closed polyline lies on the boundary layer,
    ''' the drawing's bounding rectangle is used instead.
    ''' </summary>
    Private Sub AutoCalibrateClick(sender As Object, e As EventArgs)
        Try
            Dim input As String = txtInput.Text.Trim()

            If Not File.Exists(input) Then
                MessageBox.Show("Please select an existing DXF file first.", "HATCHI LT", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            txtLog.Clear()
            Log("Auto calibration started...")

            ' An empty layer box falls back to "BOUNDARY", the same default ProcessDxf uses.
            Dim boundaryLayer As String = If(txtBoundaryLayer.Text.Trim() = "", "BOUNDARY", txtBoundaryLayer.Text.Trim())
            Dim doc As DxfDocument = DxfDocument.Load(input)

            If doc Is Nothing Then
                Log("Failed to load DXF for calibration.")
                Return
            End If

            Dim polys As List(Of List(Of P2)) = ExtractBoundaryPolygons(doc, boundaryLayer, 24)

            If polys.Count = 0 Then
                Log("No BOUNDARY polyline found. Calibration uses drawing geometry fallback.")
                polys = BuildFallbackCalibrationBoundary(doc)
            End If

            If polys.Count = 0 Then
                Log("Auto calibration failed: no usable geometry found.")
                Return
            End If

            ' The extent is taken over every vertex of every polygon, so several boundaries are
            ' calibrated as one combined box.
            Dim minX As Double = Double.MaxValue
            Dim minY As Double = Double.MaxValue
            Dim maxX As Double = Double.MinValue
            Dim maxY As Double = Double.MinValue

            For Each poly As List(Of P2) In polys
                For Each p As P2 In poly
                    minX = Math.Min(minX, p.X)
                    minY = Math.Min(minY, p.Y)
                    maxX = Math.Max(maxX, p.X)
                    maxY = Math.Max(maxY, p.Y)
                Next
            Next

            ' Width and height are floored at 0.000001, so a boundary that collapses to a line or
            ' a point still gives a positive diag and boxArea. This keeps gridSize and minArea
            ' above zero.
            Dim w As Double = Math.Max(0.000001, maxX - minX)
            Dim h As Double = Math.Max(0.000001, maxY - minY)
            Dim diag As Double = Math.Max(w, h)
            Dim boxArea As Double = Math.Max(0.000001, w * h)

            Dim entityCount As Integer = EstimateEntityCount(doc)

            ' Out-of-the-box detailed profile: slower than the final safe fill,
            ' but aims for finer geometry cleanup and split sensitivity.
            Dim gridSize As Double = diag / 350.0

            ' Busier drawings get a coarser grid, and Math.Max only ever raises it. Example: a
            ' 1000-unit extent with 50000 entities starts at 1000/350 ≈ 2.86, is raised to
            ' 1000/220 ≈ 4.55 and then to 1000/150 ≈ 6.67; the 80000 step does not apply.
            If entityCount > 15000 Then gridSize = Math.Max(gridSize, diag / 220.0)
            If entityCount > 40000 Then gridSize = Math.Max(gridSize, diag / 150.0)
            If entityCount > 80000 Then gridSize = Math.Max(gridSize, diag / 100.0)

            ' Keeps the grid between 0.05 and a tenth of the extent, with the upper end never
            ' below 0.1. In the 1000-unit example, 6.67 lies inside [0.05, 100] and stays
            ' unchanged.
            gridSize = Clamp(gridSize, 0.05, Math.Max(0.1, diag / 10.0))

            ' Worked example for a 100 × 50 boundary with 2000 entities. diag 100 gives grid
            ' 0.2857, and tolerance 0.2857/2000 ≈ 0.00014 is raised to the 0.001 floor. Minimum
            ' area is the larger of 10·0.001² = 0.00001 and 5000/1e8 = 0.00005, so 0.00005. Reach
            ' is 0.2857·2.5 ≈ 0.714, which lies inside [0.05, 4].
            Dim tol As Double = Clamp(gridSize / 2000.0, 0.001, Math.Max(0.001, gridSize / 50.0))
            Dim minArea As Double = Math.Max(tol * tol * 10.0, boxArea / 100000000.0)
            Dim reach As Double = Clamp(gridSize * 2.5, tol * 50.0, diag / 25.0)

            ' Curve sampling is 48 segments below 3000 entities, 16 above 25000 and 24 in between.
            ' The value only reaches a run through the text box.
            Dim curveSegs As Integer = 24
            If entityCount < 3000 Then curveSegs = 48
            If entityCount > 25000 Then curveSegs = 16

            txtTolerance.Text = FormatD(tol)
            txtMinimumArea.Text = FormatD(minArea)
            txtCurveSegments.Text = curveSegs.ToString()
            txtSpatialGrid.Text = FormatD(gridSize)

            If txtSplitterReach IsNot Nothing Then
                txtSplitterReach.Text = FormatD(reach)
            End If

            Log("Auto calibration completed.")
            Log("Entities: " & entityCount.ToString())
            Log("Boundary size: " & FormatD(w) & " x " & FormatD(h))
            Log("Tolerance: " & txtTolerance.Text)
            Log("Minimum area: " & txtMinimumArea.Text)
            Log("Curve segments: " & txtCurveSegments.Text)
            Log("Spatial grid size: " & txtSpatialGrid.Text)
            Log("Splitter reach: " & txtSplitterReach.Text)

        Catch ex As Exception
            ' Load and parse errors go to the log rather than a message box. Boxes written before
            ' the error keep their new values.
            Log("Auto calibration error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Restores the values the panel builders set at startup, including the hatch color and its
    ''' swatch, so the form returns to its initial state.
    ''' </summary>
    Private Sub DefaultsClick(sender As Object, e As EventArgs)
        txtBoundaryLayer.Text = "BOUNDARY"
        txtHatchLayer.Text = "HATCHI_SOLID_FILL"
        txtTolerance.Text = "0.001"
        txtMinimumArea.Text = "0.00001"
        txtCurveSegments.Text = "24"
        txtSpatialGrid.Text = "2.0"
        If txtSplitterReach IsNot Nothing Then txtSplitterReach.Text = "0.50"

        chkAggressiveGapClose.Checked = True
        If chkReinforceJunctions IsNot Nothing Then chkReinforceJunctions.Checked = True
        chkLines.Checked = True
        chkPolylines.Checked = True
        chkCircles.Checked = True
        chkArcs.Checked = True
        chkEllipses.Checked = True
        chkSplines.Checked = True
        chkOnlyInsideBoundary.Checked = True

        chkKeepBoundaryPolylines.Checked = True
        chkSmartIsland.Checked = True
        If chkSecondPassRescan IsNot Nothing Then chkSecondPassRescan.Checked = True
        chkOpenAfterExport.Checked = True

        HatchColor = Color.FromArgb(199, 199, 199)
        pnlColor.BackColor = HatchColor
    End Sub

    ''' <summary>
    ''' Only sets the flag; the worker stops at its next poll.
    ''' </summary>
    Private Sub CancelClick(sender As Object, e As EventArgs)
        CancelRequested = True
        Log("Cancel requested...")
    End Sub

    Private Sub CloseClick(sender As Object, e As EventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Checks the license before anything else, then clears the log and resets progress and
    ''' CancelRequested before validating the path, so even a missing file leaves a fresh log.
    ''' Awaiting Task.Run resumes on the UI thread, where any exception that escapes ProcessDxf is
    ''' logged and the run button is re-enabled in Finally.
    ''' </summary>
    Private Async Sub RunClick(sender As Object, e As EventArgs)
        If Not EnsureLicensed() Then Return

        txtLog.Clear()
        progress.Value = 0
        CancelRequested = False

        Dim input As String = txtInput.Text.Trim()

        If Not File.Exists(input) Then
            Log("Input DXF file not found.")
            Return
        End If

        ' The run button stays disabled until this run ends, so a second click cannot start another.
        Dim runButton As Control = DirectCast(sender, Control)
        runButton.Enabled = False

        Try
            Await Task.Run(Sub() ProcessDxf(input))
        Catch ex As Exception
            Log("ERROR: " & ex.Message)
        Finally
            runButton.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a worker thread started by RunClick. Control reads go through GetTextSafe and
    ''' GetCheckSafe, and UI writes go through Log, SetProgress and the Invoke helpers.
    ''' </summary>
    Private Sub ProcessDxf(inputFile As String)
        ' The text settings are read once here through GetTextSafe, which marshals to the UI
        ' thread and substitutes the default for a blank box. Later edits do not change these
        ' locals, although CreateHatchWithIslands reads the tolerance box again. Checkboxes are
        ' read when their stage is reached.
        Dim boundaryLayer As String = GetTextSafe(txtBoundaryLayer, "BOUNDARY")
        Dim hatchLayerName As String = GetTextSafe(txtHatchLayer, "HATCHI_SOLID_FILL")

        Dim tol As Double = ParseDouble(GetTextSafe(txtTolerance, "0.001"), 0.001)
        Dim minArea As Double = ParseDouble(GetTextSafe(txtMinimumArea, "0.00001"), 0.00001)
        ' Curve segments are clamped to 8..256, so "4" becomes 8 and "1000" becomes 256. Tolerance
        ' and minimum area are used exactly as parsed.
        Dim curveSegs As Integer = Math.Max(8, Math.Min(256, ParseInteger(GetTextSafe(txtCurveSegments, "24"), 24)))
        Dim spatialGridSize As Double = ParseDouble(GetTextSafe(txtSpatialGrid, "2.0"), 2.0)

        ' The grid size is a divisor in SegmentGridKeys and PKey-style bucketing, so zero or
        ' negative input is replaced by 2.0.
        If spatialGridSize <= 0 Then spatialGridSize = 2.0
        ' Stored in the field rather than a local because TryLocalSplitCell reads splitterReach
        ' directly. A non-positive value becomes the larger of 50·tol and a quarter of the grid:
        ' tol 0.001 and grid 2.0 give max(0.05, 0.5) = 0.5.
        splitterReach = ParseDouble(GetTextSafe(txtSplitterReach, "0.50"), 0.5)
        If splitterReach <= 0 Then splitterReach = Math.Max(tol * 50.0, spatialGridSize * 0.25)

        Log("Loading DXF...")

        Dim doc As DxfDocument = DxfDocument.Load(inputFile)
        If doc Is Nothing Then
            Log("Failed to load DXF.")
            Return
        End If

        ' The hatch layer must exist before CreateHatchWithIslands and the polyline exports look
        ' it up in doc.Layers.
        EnsureLayer(doc, hatchLayerName)

        ' The run stops here when no closed boundary polygon is found, whatever the other options
        ' say. Segment selection, the connector passes and cell filtering all test against these
        ' polygons.
        Dim boundaryPolys As List(Of List(Of P2)) = ExtractBoundaryPolygons(doc, boundaryLayer, curveSegs)
        Log("Boundary polygons found: " & boundaryPolys.Count.ToString())

        If boundaryPolys.Count = 0 Then
            Log("No closed boundary polygon found on layer: " & boundaryLayer)
            Return
        End If

        SetProgress(5)

        Dim rawSegments As New List(Of Seg2)

        ' Boundary polylines are added to the heal/cut topology as hidden barriers.
        AddBoundaryAsSegments(boundaryPolys, rawSegments)

        ' Entities on the boundary layer are skipped here, since AddBoundaryAsSegments has just
        ' added their edges.
        ExtractDrawingSegments(doc, boundaryLayer, boundaryPolys, rawSegments, curveSegs)
        Log("Raw segments: " & rawSegments.Count.ToString())

        If CancelRequested Then Return
        SetProgress(20)

        ' Removes pieces no longer than tol and segments whose endpoints snap to the same tol
        ' positions as an earlier one. This happens before healing, which keeps the quadratic
        ' healing pass smaller.
        rawSegments = RemoveTinyAndDuplicateSegments(rawSegments, tol)

        ' Order matters here. HealOpenEndpoints first joins ends lying within tol of each other or
        ' of a segment. ExtendDanglingEndpointsToBarriers finds free ends by counting ends per
        ' snapped position, so it extends only the ends that are still loose.
        If GetCheckSafe(chkAggressiveGapClose, True) Then
            rawSegments = HealOpenEndpoints(rawSegments, tol, boundaryPolys)

            ' First pass: decisive classic gap/snap handling.
            rawSegments = ExtendDanglingEndpointsToBarriers(rawSegments, tol, splitterReach, boundaryPolys)
        End If

        If GetCheckSafe(chkReinforceJunctions, True) Then
            ' Extra junction helpers make existing dividers see close neighbors as possible splits.
            rawSegments = BridgeDanglingEndpointsToNearbySegments(rawSegments, tol, splitterReach, boundaryPolys, spatialGridSize)

            ' Final Cut-Edge pass: long internal divider lines are treated
            ' as cut-edges. Endpoints are connected only through nearby barriers,
            ' preventing random small junction boxes in crowded layouts.
            rawSegments = BuildCutEdgeTopology(rawSegments, boundaryPolys, tol, splitterReach, spatialGridSize)
        End If

        Log("After heal/clean/cut-edge topology: " & rawSegments.Count.ToString())

        ' Measured on the healed segment set, so connectors added above count towards the segment
        ' thresholds.
        Dim safeGridSize As Double = EstimateSafeGridSize(rawSegments, spatialGridSize)

        ' The 1.0001 factor ignores suggestions that differ from the current grid only by
        ' floating-point noise. EstimateSafeGridSize never returns less than the requested grid
        ' when that grid is at least 0.001.
        If safeGridSize > spatialGridSize * 1.0001 Then
            Dim answer As Integer = ShowSafeGridDecisionDialog(
                spatialGridSize,
                safeGridSize,
                tol,
                minArea,
                curveSegs,
                splitterReach
            )

            ' Answer codes come from ShowSafeGridDecisionDialog. 1 keeps the grid, 2 adopts the
            ' suggestion and writes it back to the form, and 3 and 4 end the run before any
            ' splitting; closing the dialog counts as 4.
            If answer = 1 Then
                Log("User selected: continue with original spatial grid size: " & FormatD(spatialGridSize))

            ElseIf answer = 2 Then
                Log("User selected: allow automatic stability calibration.")
                ' Only the grid changes. Tolerance, area, curve segments and reach are written
                ' back with the values already in use.
                spatialGridSize = safeGridSize
                UpdateCalibrationTextBoxes(tol, minArea, curveSegs, spatialGridSize, splitterReach)
                Log("Spatial grid size changed to: " & FormatD(spatialGridSize))

            ElseIf answer = 3 Then
                ShowManualCorrectionInfo()
                Log("Processing stopped for manual parameter correction.")
                Return

            Else
                Log("Processing cancelled by user.")
                Return
            End If
        End If

        If CancelRequested Then Return
        SetProgress(35)

        ' Every segment is split at each crossing and touch point, so the graph in BuildFaces
        ' meets only at shared endpoints. The grid size sets the bucket size for the pair search.
        Dim splitSegments As List(Of Seg2) = SplitSegmentsFast(rawSegments, tol, spatialGridSize)
        Log("Planar split segments: " & splitSegments.Count.ToString())

        If CancelRequested Then Return
        SetProgress(55)

        ' Faces are traced from the split graph. FilterCells then drops faces below minArea and,
        ' when only-inside is on, faces whose vertex-average centroid lies outside every boundary.
        Dim cells As List(Of List(Of P2)) = BuildFaces(splitSegments, tol)
        cells = FilterCells(cells, minArea, boundaryPolys)

        Log("Detected cells before final subdivision: " & cells.Count.ToString())

        ' Subdivision and near-duplicate removal run only with smart unit analysis on.
        ' LocalRePolygonizer and the optional rescan then work on whatever cells remain.
        If GetCheckSafe(chkSmartIsland, True) Then
            cells = FinalSubdivisionPass(cells, splitSegments, tol, minArea)
            Log("Detected cells after final subdivision: " & cells.Count.ToString())

            cells = SmartCellFilter(cells, boundaryPolys)
        End If

        Log("Local Re-Polygonizer started...")
        ' Runs whether or not smart unit analysis is enabled.
        cells = LocalRePolygonizer(cells, splitSegments, boundaryPolys, tol, minArea)
        Log("Cells after local re-polygonizer: " & cells.Count.ToString())

        If GetCheckSafe(chkSecondPassRescan, True) Then
            cells = AddSecondPassRescanCells(cells, splitSegments, boundaryPolys, minArea, tol)
            Log("Final hatch cells after second-pass rescan: " & cells.Count.ToString())
        Else
            Log("Final hatch cells after local re-polygonizer: " & cells.Count.ToString())
        End If

        If CancelRequested Then Return
        SetProgress(70)

        Log("Building internal island hierarchy before export...")
        ' Nesting is decided by centroid containment and area. A cell lying inside a larger one
        ' becomes its child, is hatched separately and can be bridged into the parent as a hole.
        Dim hierarchyRoots As List(Of HatchCell) = BuildIslandHierarchy(cells)

        Log("Top-level island groups: " & hierarchyRoots.Count.ToString())

        Dim hatchCount As Integer = 0
        Dim failCount As Integer = 0

        For i As Integer = 0 To hierarchyRoots.Count - 1
            AddCellHatchesRecursive(doc, hierarchyRoots(i), hatchLayerName, minArea, hatchCount, failCount)

            ' Progress, log and the cancel check happen only on every tenth root group, starting
            ' with the first. Example with 40 roots: at i = 20 the value is 70 + CInt(25·20/40) =
            ' 70 + CInt(12.5) = 82, since CInt rounds half to even.
            If i Mod 10 = 0 Then
                Dim pct As Integer = 70 + CInt(25.0 * i / Math.Max(1, hierarchyRoots.Count))
                SetProgress(Math.Min(95, pct))
                Log("Hatching island group " & (i + 1).ToString() & " / " & hierarchyRoots.Count.ToString())

                ' A cancel here returns before Save, so hatches already added to the in-memory
                ' document are discarded with it.
                If CancelRequested Then Return
            End If
        Next

        ' The output goes into the input's folder with "_HATCHED" appended to the base name.
        Dim outputFile As String = Path.Combine(Path.GetDirectoryName(inputFile), Path.GetFileNameWithoutExtension(inputFile) & "_HATCHED.dxf")

        Log("Saving DXF...")
        doc.Save(outputFile)

        SetProgress(100)
        Log("")
        Log("DONE")
        Log("Created hatches: " & hatchCount.ToString())
        Log("Failed hatches: " & failCount.ToString())
        Log("Output: " & outputFile)

        If GetCheckSafe(chkOpenAfterExport, True) Then
            ' BeginInvoke queues the question on the UI thread and returns at once. The worker,
            ' and with it RunClick's Finally that re-enables the button, finishes without waiting
            ' for the answer.
            BeginInvoke(CType(Sub()
                                If MessageBox.Show("DXF processing completed." & Environment.NewLine &
                                           "Open exported file?" & Environment.NewLine & outputFile,
                                           "HATCHI LT",
                                           MessageBoxButtons.YesNo,
                                           MessageBoxIcon.Question) = DialogResult.Yes Then
                                    Try
                                        ' Mono's shell execute does not hand a data file to the
                                        ' desktop's opener, so on Unix xdg-open is called directly.
                                        If Environment.OSVersion.Platform = PlatformID.Unix Then
                                            Process.Start("xdg-open", """" & outputFile & """")
                                        Else
                                            Process.Start(New ProcessStartInfo(outputFile) With {.UseShellExecute = True})
                                        End If
                                    Catch ex As Exception
                                        MessageBox.Show("Cannot open file: " & ex.Message)
                                    End Try
                                End If
                            End Sub, Action))
        End If
    End Sub

#Region "Licence"

    ''' <summary>
    ''' Runs on the form's Shown event. A valid stored key marks the session licensed; otherwise the
    ''' activation dialog opens. A failed or cancelled activation, like any exception here, shows a
    ''' message and closes the main form.
    ''' </summary>
    Private Sub LicenseStartupCheck(sender As Object, e As EventArgs)
        Try
            LicenseValidated = CheckStoredLicense()
            UpdateLicenseStatusLabel(LicenseValidated)

            If Not LicenseValidated Then
                Dim ok As Boolean = ShowActivationDialog()
                UpdateLicenseStatusLabel(ok)

                If Not ok Then
                    MessageBox.Show("A HATCHI LT nincs aktiválva. A program bezárul.", "HATCHI LT licence", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Me.Close()
                    Return
                End If
            End If

            ' Reached after a stored key validated and after a successful activation, so both
            ' routes end with the flag set, the label green and "Licence OK." logged.
            LicenseValidated = True
            UpdateLicenseStatusLabel(True)
            Log("Licence OK.")
        Catch ex As Exception
            MessageBox.Show("Licencellenőrzési hiba: " & ex.Message, "HATCHI LT licence", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Used by RunClick. It tries the cached flag first, then the stored key, and only then the
    ''' activation dialog. A failed activation leaves the flag False, so the next run asks again.
    ''' </summary>
    Private Function EnsureLicensed() As Boolean
        If LicenseValidated Then Return True

        If CheckStoredLicense() Then
            LicenseValidated = True
            UpdateLicenseStatusLabel(True)
            Return True
        End If

        Dim ok As Boolean = ShowActivationDialog()
        LicenseValidated = ok
        UpdateLicenseStatusLabel(ok)
        Return ok
    End Function

    ''' <summary>
    ''' Callable from any thread: off the UI thread it re-queues itself with BeginInvoke and returns
    ''' at once. The null check covers calls made before BuildUi created the label.
    ''' </summary>
    Private Sub UpdateLicenseStatusLabel(isActive As Boolean)
        If lblLicenseStatus IsNot Nothing Then
            If lblLicenseStatus.InvokeRequired Then
                lblLicenseStatus.BeginInvoke(New Action(Of Boolean)(AddressOf UpdateLicenseStatusLabel), isActive)
                Return
            End If

            If isActive Then
                lblLicenseStatus.Text = "Licence: ACTIVE"
                lblLicenseStatus.ForeColor = Color.FromArgb(20, 130, 60)
            Else
                lblLicenseStatus.Text = "Licence: NOT ACTIVATED"
                lblLicenseStatus.ForeColor = Color.FromArgb(180, 40, 40)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the key from HKEY_CURRENT_USER and compares it with the key derived from the current
    ''' machine id. A missing subkey, an empty value or any exception all mean "not licensed".
    ''' </summary>
    Private Function CheckStoredLicense() As Boolean
        Try
            Dim machineId As String = GetMachineId()
            Dim savedKey As String = ""

            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(LicenseRegistryPath, False)
                If key IsNot Nothing Then
                    savedKey = Convert.ToString(key.GetValue(LicenseRegistryValue, ""))
                End If
            End Using

            If String.IsNullOrWhiteSpace(savedKey) Then Return False
            Return ValidateLicenseKey(machineId, savedKey)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a modal activation form that shows the read-only machine id and a key box. Activate
    ''' validates the key and, on success, saves it, updates the label and closes with isActivated
    ''' True. Cancel, Escape or closing the window leave it False, and that value is returned after
    ''' ShowDialog.
    ''' </summary>
    Private Function ShowActivationDialog() As Boolean
        Dim machineId As String = GetMachineId()

        Dim dlg As New Form()
        dlg.Text = "HATCHI LT - Activation"
        dlg.Width = 620
        dlg.Height = 330
        dlg.StartPosition = FormStartPosition.CenterParent
        dlg.FormBorderStyle = FormBorderStyle.FixedDialog
        dlg.MaximizeBox = False
        dlg.MinimizeBox = False
        dlg.BackColor = Color.FromArgb(232, 240, 242)

        Dim title As New Label()
        title.Text = "HATCHI LT aktiválás"
        title.Left = 20
        title.Top = 18
        title.Width = 560
        title.Height = 32
        title.Font = UiFontBold
        title.ForeColor = Color.FromArgb(20, 70, 105)
        dlg.Controls.Add(title)

        Dim info As New Label()
        info.Text = "Másold ki a Machine ID-t, generáld le hozzá a licenckulcsot," & Environment.NewLine &
                    "majd illeszd be a License key mezőbe."
        info.Left = 20
        info.Top = 58
        info.Width = 560
        info.Height = 42
        info.Font = UiFont
        dlg.Controls.Add(info)

        Dim lblMachine As New Label()
        lblMachine.Text = "Machine ID:"
        lblMachine.Left = 20
        lblMachine.Top = 112
        lblMachine.Width = 110
        lblMachine.Font = UiFont
        dlg.Controls.Add(lblMachine)

        Dim txtMachine As New TextBox()
        txtMachine.Left = 135
        txtMachine.Top = 108
        txtMachine.Width = 350
        txtMachine.Text = machineId
        txtMachine.ReadOnly = True
        txtMachine.Font = UiFontBold
        dlg.Controls.Add(txtMachine)

        Dim btnCopy As New Button()
        btnCopy.Text = "Copy"
        btnCopy.Left = 500
        btnCopy.Top = 106
        btnCopy.Width = 70
        btnCopy.Height = 28
        btnCopy.Font = UiFontBold
        AddHandler btnCopy.Click, Sub()
                                      Clipboard.SetText(machineId)
                                      MessageBox.Show("Machine ID kimásolva.", "HATCHI LT")
                                  End Sub
        dlg.Controls.Add(btnCopy)

        Dim lblKey As New Label()
        lblKey.Text = "License key:"
        lblKey.Left = 20
        lblKey.Top = 158
        lblKey.Width = 110
        lblKey.Font = UiFont
        dlg.Controls.Add(lblKey)

        Dim txtKey As New TextBox()
        txtKey.Left = 135
        txtKey.Top = 154
        txtKey.Width = 435
        txtKey.Font = UiFontBold
        txtKey.CharacterCasing = CharacterCasing.Upper
        dlg.Controls.Add(txtKey)

        ' Captured by the button lambdas. ShowDialog blocks until the form closes, so the value is
        ' final when the method returns it.
        Dim isActivated As Boolean = False

        Dim btnActivate As New Button()
        btnActivate.Text = "Activate"
        btnActivate.Left = 135
        btnActivate.Top = 210
        btnActivate.Width = 120
        btnActivate.Height = 34
        btnActivate.Font = UiFontBold
        AddHandler btnActivate.Click, Sub()
                                          ' ValidateLicenseKey also strips hyphens and spaces, so
                                          ' a key typed in dash-separated groups still matches.
                                          Dim key As String = txtKey.Text.Trim().ToUpperInvariant()
                                          If ValidateLicenseKey(machineId, key) Then
                                              SaveLicense(machineId, key)
                                              UpdateLicenseStatusLabel(True)
                                              isActivated = True
                                              dlg.Close()
                                          Else
                                              MessageBox.Show("Érvénytelen licenckulcs ehhez a géphez.",
                                                              "HATCHI LT licence",
                                                              MessageBoxButtons.OK,
                                                              MessageBoxIcon.Exclamation)
                                          End If
                                      End Sub
        dlg.Controls.Add(btnActivate)

        Dim btnCancel As New Button()
        btnCancel.Text = "Cancel"
        btnCancel.Left = 270
        btnCancel.Top = 210
        btnCancel.Width = 120
        btnCancel.Height = 34
        btnCancel.Font = UiFontBold
        AddHandler btnCancel.Click, Sub()
                                        isActivated = False
                                        dlg.Close()
                                    End Sub
        dlg.Controls.Add(btnCancel)

        ' Enter triggers Activate and Escape triggers Cancel through the dialog's accept and
        ' cancel buttons.
        dlg.AcceptButton = btnActivate
        dlg.CancelButton = btnCancel

        dlg.ShowDialog(Me)
        Return isActivated
    End Function

    ''' <summary>
    ''' Prefers the Windows MachineGuid value under HKLM\SOFTWARE\Microsoft\Cryptography. If that
    ''' key or value is missing, blank or unreadable, the id becomes the first 20 hex characters of
    ''' a SHA-256 over the machine name, domain name and processor count. Both routes pass through
    ''' NormalizeMachineId, giving upper-case letters and digits in dash-separated groups of four.
    ''' </summary>
    Private Function GetMachineId() As String
        Try
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Cryptography", False)
                If key IsNot Nothing Then
                    Dim machineGuid As String = Convert.ToString(key.GetValue("MachineGuid", ""))
                    If Not String.IsNullOrWhiteSpace(machineGuid) Then
                        Return NormalizeMachineId(machineGuid)
                    End If
                End If
            End Using
        Catch
        End Try

        ' The fallback depends on machine name, domain and processor count. Changing any of them
        ' gives a new id, and a previously stored key then no longer validates.
        Dim fallback As String = Environment.MachineName & "|" & Environment.UserDomainName & "|" & Environment.ProcessorCount.ToString()
        Return NormalizeMachineId(ComputeSha256Hex(fallback).Substring(0, 20))
    End Function

    ''' <summary>
    ''' Upper-cases the input, keeps only letters and digits, and groups them four at a time from
    ''' the left. Example: "ab-12 cd34e" becomes "AB12CD34E" and then "AB12-CD34-E". Input with no
    ''' letters or digits falls back to a hash of the machine name, so the result is never empty.
    ''' </summary>
    Private Function NormalizeMachineId(value As String) As String
        If value Is Nothing Then value = ""

        Dim sb As New StringBuilder()
        Dim upper As String = value.ToUpperInvariant()

        For Each ch As Char In upper
            If Char.IsLetterOrDigit(ch) Then sb.Append(ch)
        Next

        Dim clean As String = sb.ToString()
        If clean.Length = 0 Then
            clean = ComputeSha256Hex(Environment.MachineName).Substring(0, 20)
        End If

        Dim groups As New List(Of String)

        For i As Integer = 0 To clean.Length - 1 Step 4
            groups.Add(clean.Substring(i, Math.Min(4, clean.Length - i)))
        Next

        Return String.Join("-", groups)
    End Function

    ''' <summary>
    ''' The expected key is hashed from the machine id as given, dashes included. The entered key is
    ''' compared after stripping hyphens and spaces and ignoring case, so a key typed as groups of
    ''' four with hyphens matches the same 32 characters typed without them. A blank id or key is
    ''' rejected before hashing.
    ''' </summary>
    Private Function ValidateLicenseKey(machineId As String, licenseKey As String) As Boolean
        If String.IsNullOrWhiteSpace(machineId) Then Return False
        If String.IsNullOrWhiteSpace(licenseKey) Then Return False

        Dim expected As String = GenerateLicenseKeyForMachine(machineId)
        Dim entered As String = licenseKey.Trim().Replace("-", "").Replace(" ", "").ToUpperInvariant()
        Return String.Equals(expected, entered, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Hashes the trimmed, upper-case machine id joined to SecretSalt by "|" and keeps the first 32
    ''' hex characters. The dashes of the normalized id are part of the hashed text, so a key must
    ''' be generated from the id exactly as the dialog shows it.
    ''' </summary>
    Private Function GenerateLicenseKeyForMachine(machineId As String) As String
        Dim clean As String = machineId.Trim().ToUpperInvariant()
        Dim payload As String = clean & "|" & SecretSalt
        Return ComputeSha256Hex(payload).Substring(0, 32).ToUpperInvariant()
    End Function

    ''' <summary>
    ''' BitConverter renders each byte as two upper-case hex digits joined by hyphens. Removing the
    ''' hyphens leaves a 64-character upper-case string, and callers take prefixes of it.
    ''' </summary>
    Private Function ComputeSha256Hex(text As String) As String
        Using sha As SHA256 = SHA256.Create()
            Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(text))).Replace("-", "")
        End Using
    End Function

    ''' <summary>
    ''' CreateSubKey opens the subkey or creates it if absent. Both values are stored trimmed and
    ''' upper-case, matching what CheckStoredLicense and ValidateLicenseKey compare.
    ''' </summary>
    Private Sub SaveLicense(machineId As String, licenseKey As String)
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(LicenseRegistryPath)
            key.SetValue(LicenseMachineValue, machineId.Trim().ToUpperInvariant(), RegistryValueKind.String)
            key.SetValue(LicenseRegistryValue, licenseKey.Trim().ToUpperInvariant(), RegistryValueKind.String)
        End Using
    End Sub

#End Region

#Region "Extraction"

    ''' <summary>
    ''' Collects closed 2D polylines on the boundary layer (case-insensitive name) that have at
    ''' least three vertices. Each edge is taken as a straight line between vertex positions.
    ''' Polygons with an absolute area of 1e-9 or less are dropped, and each kept polygon is made
    ''' counter-clockwise in place.
    ''' </summary>
    Private Function ExtractBoundaryPolygons(doc As DxfDocument, layerName As String, curveSegs As Integer) As List(Of List(Of P2))
        Dim result As New List(Of List(Of P2))

        For Each pl As Polyline2D In New List(Of Polyline2D)(doc.Entities.Polylines2D)
            If pl.Layer IsNot Nothing AndAlso
               IsLayer(pl.Layer.Name, layerName) AndAlso
               pl.IsClosed AndAlso
               pl.Vertexes.Count >= 3 Then

                Dim pts As List(Of P2) = Polyline2DToPoints(pl)
                If Math.Abs(Area(pts)) > 0.000000001 Then result.Add(EnsureCcw(pts))
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Adds every polygon edge, including the closing edge from the last vertex back to the first.
    ''' Each boundary thus becomes a closed barrier in the segment set, and later faces can close
    ''' against it.
    ''' </summary>
    Private Sub AddBoundaryAsSegments(polys As List(Of List(Of P2)), segs As List(Of Seg2))
        For Each poly As List(Of P2) In polys
            For i As Integer = 0 To poly.Count - 1
                segs.Add(New Seg2(poly(i), poly((i + 1) Mod poly.Count)))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Converts each enabled entity type that is not on the boundary layer into straight segments
    ''' and passes them through AddIfInside; entities without a layer are skipped. Lines give one
    ''' segment and polylines one per edge. Circles give a closed ring of curveSegs points and arcs
    ''' an open chain of curveSegs + 1 points, while ellipses and splines go through reflection.
    ''' </summary>
    Private Sub ExtractDrawingSegments(doc As DxfDocument, boundaryLayer As String, boundaries As List(Of List(Of P2)), segs As List(Of Seg2), curveSegs As Integer)
        If GetCheckSafe(chkLines, True) Then
            For Each ln As Line In New List(Of Line)(doc.Entities.Lines)
                If ln.Layer IsNot Nothing AndAlso Not IsLayer(ln.Layer.Name, boundaryLayer) Then
                    AddIfInside(New Seg2(New P2(ln.StartPoint.X, ln.StartPoint.Y), New P2(ln.EndPoint.X, ln.EndPoint.Y)), boundaries, segs)
                End If
            Next
        End If

        If GetCheckSafe(chkPolylines, True) Then
            For Each pl As Polyline2D In New List(Of Polyline2D)(doc.Entities.Polylines2D)
                If pl.Layer IsNot Nothing AndAlso Not IsLayer(pl.Layer.Name, boundaryLayer) Then
                    Dim pts As List(Of P2) = Polyline2DToPoints(pl)
                    For i As Integer = 0 To pts.Count - 2
                        AddIfInside(New Seg2(pts(i), pts(i + 1)), boundaries, segs)
                    Next
                    If pl.IsClosed AndAlso pts.Count > 2 Then AddIfInside(New Seg2(pts(pts.Count - 1), pts(0)), boundaries, segs)
                End If
            Next
        End If

        If GetCheckSafe(chkCircles, True) Then
            For Each c As Circle In New List(Of Circle)(doc.Entities.Circles)
                If c.Layer IsNot Nothing AndAlso Not IsLayer(c.Layer.Name, boundaryLayer) Then
                    Dim pts As New List(Of P2)
                    ' Example with curveSegs 24: one vertex every 15 degrees starting at angle 0.
                    ' The closed flag passed below adds the edge from the last vertex back to the
                    ' first.
                    For i As Integer = 0 To curveSegs - 1
                        Dim a As Double = 2.0 * Math.PI * i / curveSegs
                        pts.Add(New P2(c.Center.X + c.Radius * Math.Cos(a), c.Center.Y + c.Radius * Math.Sin(a)))
                    Next
                    AddPolySegmentsIfInside(pts, True, boundaries, segs)
                End If
            Next
        End If

        If GetCheckSafe(chkArcs, True) Then
            For Each a0 As Arc In New List(Of Arc)(doc.Entities.Arcs)
                If a0.Layer IsNot Nothing AndAlso Not IsLayer(a0.Layer.Name, boundaryLayer) Then
                    Dim pts As New List(Of P2)
                    Dim startAngle As Double = a0.StartAngle * Math.PI / 180.0
                    ' A non-positive sweep gets a full turn added, so the arc always runs
                    ' counter-clockwise from start to end. Example: start 350 and end 10 give
                    ' -340, then 20 degrees; equal angles give a full circle.
                    Dim sweep As Double = a0.EndAngle * Math.PI / 180.0 - startAngle
                    If sweep <= 0 Then sweep += 2.0 * Math.PI
                    ' The point count does not depend on the sweep, so a 20-degree arc and a
                    ' 340-degree arc both become curveSegs segments. Both chains include the start
                    ' and end points.
                    For i As Integer = 0 To curveSegs
                        Dim t As Double = i / curveSegs
                        Dim ang As Double = startAngle + sweep * t
                        pts.Add(New P2(a0.Center.X + a0.Radius * Math.Cos(ang), a0.Center.Y + a0.Radius * Math.Sin(ang)))
                    Next
                    AddPolySegmentsIfInside(pts, False, boundaries, segs)
                End If
            Next
        End If

        If GetCheckSafe(chkEllipses, True) Then ExtractReflectionCollection(doc, "Ellipses", boundaryLayer, boundaries, segs, curveSegs)
        If GetCheckSafe(chkSplines, True) Then ExtractReflectionCollection(doc, "Splines", boundaryLayer, boundaries, segs, curveSegs)
    End Sub

    ''' <summary>
    ''' Looks up the named collection on doc.Entities by reflection; a missing property or a
    ''' non-enumerable value returns quietly. Each entity is processed in its own Try, so one
    ''' unreadable entity is skipped without stopping the others.
    ''' </summary>
    Private Sub ExtractReflectionCollection(doc As DxfDocument, collectionName As String, boundaryLayer As String, boundaries As List(Of List(Of P2)), segs As List(Of Seg2), curveSegs As Integer)
        Try
            Dim prop = doc.Entities.GetType().GetProperty(collectionName)
            If prop Is Nothing Then Return

            Dim colObj = TryCast(prop.GetValue(doc.Entities, Nothing), System.Collections.IEnumerable)
            If colObj Is Nothing Then Return

            For Each ent In colObj
                Try
                    Dim layerObj = ent.GetType().GetProperty("Layer")?.GetValue(ent, Nothing)
                    If layerObj Is Nothing Then Continue For

                    Dim layerName As String = Convert.ToString(layerObj.GetType().GetProperty("Name")?.GetValue(layerObj, Nothing))
                    If IsLayer(layerName, boundaryLayer) Then Continue For

                    Dim pts As List(Of P2) = CurveObjectToPoints(ent, curveSegs)
                    If pts Is Nothing OrElse pts.Count < 2 Then Continue For

                    ' The chain counts as closed when its first and last points are within 0.0001,
                    ' which holds for sampled ellipses. The resulting closing edge is near zero
                    ' length and is removed later by RemoveTinyAndDuplicateSegments.
                    Dim isClosed As Boolean = Dist(pts(0), pts(pts.Count - 1)) < 0.0001
                    AddPolySegmentsIfInside(pts, isClosed, boundaries, segs)
                Catch
                End Try
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Chooses the conversion by the lower-cased runtime type name. For splines it uses the fit
    ''' points and, when fewer than two were found, appends the control points, so the result is the
    ''' polygon through those points rather than a sampled curve. Ellipses are sampled as a full
    ''' loop, and any other type returns an empty list.
    ''' </summary>
    Private Function CurveObjectToPoints(obj As Object, curveSegs As Integer) As List(Of P2)
        Dim t As String = obj.GetType().Name.ToLowerInvariant()
        Dim pts As New List(Of P2)

        If t.Contains("spline") Then
            Dim fitObj = obj.GetType().GetProperty("FitPoints")?.GetValue(obj, Nothing)
            Dim ctrlObj = obj.GetType().GetProperty("ControlPoints")?.GetValue(obj, Nothing)

            AddPointsReflect(pts, fitObj)
            If pts.Count < 2 Then AddPointsReflect(pts, ctrlObj)

            Return pts
        End If

        If t.Contains("ellipse") Then
            Dim centerObj = obj.GetType().GetProperty("Center")?.GetValue(obj, Nothing)
            Dim majorObj = obj.GetType().GetProperty("MajorAxis")?.GetValue(obj, Nothing)
            Dim minorObj = obj.GetType().GetProperty("MinorAxis")?.GetValue(obj, Nothing)

            If centerObj Is Nothing OrElse majorObj Is Nothing OrElse minorObj Is Nothing Then Return pts

            Dim cx As Double = GetCoord(centerObj, "X")
            Dim cy As Double = GetCoord(centerObj, "Y")
            ' MajorAxis and MinorAxis are full axis lengths and Rotation is in degrees, so the
            ' half-axes are taken and the major direction comes from the rotation.
            Dim majorLen As Double = Convert.ToDouble(majorObj, CultureInfo.InvariantCulture) * 0.5
            Dim rotation As Double = Convert.ToDouble(obj.GetType().GetProperty("Rotation")?.GetValue(obj, Nothing), CultureInfo.InvariantCulture) * Math.PI / 180.0
            Dim majorX As Double = majorLen * Math.Cos(rotation)
            Dim majorY As Double = majorLen * Math.Sin(rotation)

            If majorLen <= 0 Then Return pts

            ' The ellipse is always sampled as a full closed loop, and start and end parameters
            ' are not read. The minor offset is the unit normal multiplied by half of MinorAxis.
            Dim minorLen As Double = Convert.ToDouble(minorObj, CultureInfo.InvariantCulture) * 0.5
            ' (ux, uy) is the unit major direction, and (nx, ny) = (-uy, ux) is that direction
            ' turned 90 degrees counter-clockwise. Example: rotation 0, MajorAxis 10 and MinorAxis
            ' 4 give majorLen 5 and minorLen 2, with points (cx+5, cy) at a = 0 and (cx, cy+2) at
            ' a = 90 degrees.
            Dim ux As Double = majorX / majorLen
            Dim uy As Double = majorY / majorLen
            Dim nx As Double = -uy
            Dim ny As Double = ux

            ' curveSegs + 1 points, so the last meets the first and the caller sees a closed loop.
            For i As Integer = 0 To curveSegs
                Dim a As Double = 2.0 * Math.PI * i / curveSegs
                pts.Add(New P2(
                    cx + Math.Cos(a) * majorX + Math.Sin(a) * nx * minorLen,
                    cy + Math.Cos(a) * majorY + Math.Sin(a) * ny * minorLen
                ))
            Next
        End If

        Return pts
    End Function

    ''' <summary>
    ''' Each item either exposes a Position property, whose value supplies X and Y, or is used
    ''' itself as the point. Items that throw are skipped, and through GetCoord a missing X or Y
    ''' reads as 0.
    ''' </summary>
    Private Sub AddPointsReflect(points As List(Of P2), colObj As Object)
        If colObj Is Nothing Then Return

        Dim enumerable = TryCast(colObj, System.Collections.IEnumerable)
        If enumerable Is Nothing Then Return

        For Each p In enumerable
            Try
                Dim pointObj = p.GetType().GetProperty("Position")?.GetValue(p, Nothing)
                If pointObj Is Nothing Then pointObj = p
                points.Add(New P2(GetCoord(pointObj, "X"), GetCoord(pointObj, "Y")))
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Reads a numeric property by name using invariant culture. Any failure, including a missing
    ''' property, gives 0.0 instead of an exception.
    ''' </summary>
    Private Function GetCoord(obj As Object, name As String) As Double
        Try
            Return Convert.ToDouble(obj.GetType().GetProperty(name).GetValue(obj, Nothing), CultureInfo.InvariantCulture)
        Catch
            Return 0.0
        End Try
    End Function

    ''' <summary>
    ''' Adds the chain edge by edge. The closing edge is added only when closed is set and there are
    ''' more than two points, so a two-point chain never gets a reverse duplicate.
    ''' </summary>
    Private Sub AddPolySegmentsIfInside(pts As List(Of P2), closed As Boolean, boundaries As List(Of List(Of P2)), segs As List(Of Seg2))
        For i As Integer = 0 To pts.Count - 2
            AddIfInside(New Seg2(pts(i), pts(i + 1)), boundaries, segs)
        Next

        If closed AndAlso pts.Count > 2 Then
            AddIfInside(New Seg2(pts(pts.Count - 1), pts(0)), boundaries, segs)
        End If
    End Sub

    ''' <summary>
    ''' With only-inside on, a segment is kept whole when its midpoint or either endpoint lies
    ''' inside any boundary; nothing is clipped. Example: with a boundary covering 0..10, a segment
    ''' from (-5, 5) to (5, 5) keeps its outside half because (5, 5) is inside.
    ''' </summary>
    Private Sub AddIfInside(s As Seg2, boundaries As List(Of List(Of P2)), segs As List(Of Seg2))
        If Not GetCheckSafe(chkOnlyInsideBoundary, True) Then
            segs.Add(s)
            Return
        End If

        Dim mid As New P2((s.A.X + s.B.X) / 2, (s.A.Y + s.B.Y) / 2)

        If InsideAny(mid, boundaries) OrElse InsideAny(s.A, boundaries) OrElse InsideAny(s.B, boundaries) Then
            segs.Add(s)
        End If
    End Sub

#End Region

#Region "Planar graph"

    ''' <summary>
    ''' Runs two gap-closing passes over the endpoint list, both limited to distances above 1e-7 and
    ''' at most tol. First, each endpoint is paired greedily, in list order, with the nearest
    ''' endpoint not yet used, and a connector is added; an endpoint joins at most one such pair.
    ''' Second, each endpoint gets a connector to the nearest point on any original segment within
    ''' tol. Both passes compare every endpoint with every other endpoint or segment, so cost grows
    ''' quadratically.
    ''' </summary>
    Private Function HealOpenEndpoints(segs As List(Of Seg2), tol As Double, boundaries As List(Of List(Of P2))) As List(Of Seg2)
        Dim res As New List(Of Seg2)(segs)
        Dim ends As New List(Of P2)

        For Each s As Seg2 In segs
            ends.Add(s.A)
            ends.Add(s.B)
        Next

        Dim used As New HashSet(Of Integer)

        For i As Integer = 0 To ends.Count - 1
            If used.Contains(i) Then Continue For

            Dim bestJ As Integer = -1
            Dim bestD As Double = tol

            For j As Integer = i + 1 To ends.Count - 1
                If used.Contains(j) Then Continue For

                Dim d As Double = Dist(ends(i), ends(j))
                If d > 0.0000001 AndAlso d <= bestD Then
                    bestD = d
                    bestJ = j
                End If
            Next

            If bestJ >= 0 Then
                res.Add(New Seg2(ends(i), ends(bestJ)))
                used.Add(i)
                used.Add(bestJ)
            End If
        Next

        ' An endpoint's own segment yields the endpoint itself at distance 0, which the 1e-7 lower
        ' bound excludes, so only other segments can be chosen.
        For i As Integer = 0 To ends.Count - 1
            Dim p As P2 = ends(i)
            Dim best As P2 = Nothing
            Dim bestD As Double = tol

            For Each s As Seg2 In segs
                Dim c As P2 = ClosestPointOnSegment(p, s)
                Dim d As Double = Dist(p, c)

                If d > 0.0000001 AndAlso d <= bestD Then
                    bestD = d
                    best = c
                End If
            Next

            If Not best Is Nothing Then
                res.Add(New Seg2(p, best))
            End If
        Next

        ' Deduplicating at a quarter of tol keeps connectors longer than tol/4. With tol 0.001, a
        ' 0.0005 connector survives and a 0.0002 one is dropped.
        Return RemoveTinyAndDuplicateSegments(res, tol * 0.25)
    End Function

    ''' <summary>
    ''' Finds free endpoints, whose snapped position (PKey at tol) holds exactly one segment end,
    ''' and casts a ray from each one onward past the end. The nearest crossing with another
    ''' segment, more than 2·tol and at most reach away, is joined by a new segment if the midpoint
    ''' or either end lies inside a boundary. A reach not above tol disables the pass.
    ''' </summary>
    Private Function ExtendDanglingEndpointsToBarriers(segs As List(Of Seg2), tol As Double, reach As Double, boundaries As List(Of List(Of P2))) As List(Of Seg2)
        If reach <= tol Then Return segs

        Dim res As New List(Of Seg2)(segs)
        Dim degreeMap As New Dictionary(Of String, List(Of Tuple(Of Integer, Boolean)))()

        ' Each snapped position collects the segment ends found there as (segment index, is-A end)
        ' pairs.
        For i As Integer = 0 To segs.Count - 1
            Dim aKey As String = PKey(segs(i).A, tol)
            Dim bKey As String = PKey(segs(i).B, tol)

            If Not degreeMap.ContainsKey(aKey) Then degreeMap(aKey) = New List(Of Tuple(Of Integer, Boolean))()
            If Not degreeMap.ContainsKey(bKey) Then degreeMap(bKey) = New List(Of Tuple(Of Integer, Boolean))()

            degreeMap(aKey).Add(Tuple.Create(i, True))
            degreeMap(bKey).Add(Tuple.Create(i, False))
        Next

        Dim extensions As Integer = 0

        For Each kvp As KeyValuePair(Of String, List(Of Tuple(Of Integer, Boolean))) In degreeMap
            ' A single end at a position marks a free end. Ends that received a connector in
            ' HealOpenEndpoints share its exact endpoint, hence its key, and are left alone.
            If kvp.Value.Count <> 1 Then Continue For

            Dim segIndex As Integer = kvp.Value(0).Item1
            Dim isA As Boolean = kvp.Value(0).Item2
            Dim own As Seg2 = segs(segIndex)
            Dim source As P2 = If(isA, own.A, own.B)
            ' The ray runs from the other end through the free end and beyond. Example: segment
            ' (0,0)-(5,0) with (5,0) free gives direction (1,0), so a divider at x = 5.3 is hit at
            ' rayT 0.3 and joined when reach is at least 0.3.
            Dim target As P2 = If(isA, own.B, own.A)

            Dim dx As Double = source.X - target.X
            Dim dy As Double = source.Y - target.Y
            Dim len As Double = Math.Sqrt(dx * dx + dy * dy)

            If len <= tol Then Continue For

            dx /= len
            dy /= len

            Dim bestHit As P2 = Nothing
            ' Starting one unit above reach lets any hit within reach win the first comparison.
            ' After that, only strictly nearer hits replace it.
            Dim bestRayDistance As Double = reach + 1.0

            For i As Integer = 0 To segs.Count - 1
                If i = segIndex Then Continue For

                Dim hit As P2 = Nothing
                Dim rayT As Double = 0.0

                If RaySegmentIntersection(source, dx, dy, segs(i), hit, rayT, tol) Then
                    ' Hits within 2·tol of the source come from segments already touching the free
                    ' end. Without this check they would always win as the nearest.
                    If rayT <= tol * 2.0 OrElse rayT > reach OrElse rayT >= bestRayDistance Then Continue For

                    Dim probe As New P2((source.X + hit.X) / 2, (source.Y + hit.Y) / 2)

                    If InsideAny(probe, boundaries) OrElse InsideAny(source, boundaries) OrElse InsideAny(hit, boundaries) Then
                        bestRayDistance = rayT
                        bestHit = hit
                    End If
                End If
            Next

            If Not bestHit Is Nothing AndAlso Dist(source, bestHit) > tol Then
                res.Add(New Seg2(source, bestHit))
                extensions += 1
            End If
        Next

        If extensions > 0 Then Log("Smart splitter extension helpers added: " & extensions.ToString())

        Return RemoveTinyAndDuplicateSegments(res, tol * 0.25)
    End Function

    ''' <summary>
    ''' Connects ends of degree one, counted at PKey snapping, to the nearest point on another
    ''' segment more than 1.5·tol and less than reach away. The same inside-boundary probe as in the
    ''' ray pass applies. Unlike the ray pass, the connection may point in any direction, and a
    ''' spatial hash keeps the search local.
    ''' </summary>
    Private Function BridgeDanglingEndpointsToNearbySegments(segs As List(Of Seg2), tol As Double, reach As Double, boundaries As List(Of List(Of P2)), gridSize As Double) As List(Of Seg2)
        If reach <= tol Then Return segs

        Dim res As New List(Of Seg2)(segs)
        Dim degree As New Dictionary(Of String, Integer)()

        For Each s As Seg2 In segs
            Dim aKey As String = PKey(s.A, tol)
            Dim bKey As String = PKey(s.B, tol)
            If Not degree.ContainsKey(aKey) Then degree.Add(aKey, 0)
            If Not degree.ContainsKey(bKey) Then degree.Add(bKey, 0)
            degree(aKey) += 1
            degree(bKey) += 1
        Next

        ' The bucket size is at least reach, so the 3×3 block searched around an endpoint's cell
        ' extends at least reach in every direction. Example: reach 0.5, grid 2.0 and tol 0.001
        ' give a bucket size of 2.0.
        Dim searchRadius As Double = Math.Max(Math.Max(reach, gridSize), tol * 50.0)
        Dim grid As New Dictionary(Of String, List(Of Integer))()

        For i As Integer = 0 To segs.Count - 1
            For Each key As String In SegmentGridKeys(segs(i), searchRadius)
                If Not grid.ContainsKey(key) Then grid.Add(key, New List(Of Integer)())
                grid(key).Add(i)
            Next
        Next

        Dim candidates As New List(Of Tuple(Of P2, Integer))()

        For i As Integer = 0 To segs.Count - 1
            If degree.ContainsKey(PKey(segs(i).A, tol)) AndAlso degree(PKey(segs(i).A, tol)) <= 1 Then
                candidates.Add(Tuple.Create(segs(i).A, i))
            End If

            If degree.ContainsKey(PKey(segs(i).B, tol)) AndAlso degree(PKey(segs(i).B, tol)) <= 1 Then
                candidates.Add(Tuple.Create(segs(i).B, i))
            End If
        Next

        Dim added As Integer = 0
        ' Markers join the snapped endpoint key and the target key. Two candidates that snap to
        ' the same position and find the same target therefore add only one connector.
        Dim connected As New HashSet(Of String)()

        For Each t As Tuple(Of P2, Integer) In candidates
            Dim p As P2 = t.Item1
            Dim ownIndex As Integer = t.Item2
            Dim cellX As Integer = CInt(Math.Floor(p.X / searchRadius))
            Dim cellY As Integer = CInt(Math.Floor(p.Y / searchRadius))

            Dim best As P2 = Nothing
            Dim bestDist As Double = reach

            For ox As Integer = -1 To 1
                For oy As Integer = -1 To 1
                    Dim key As String = (cellX + ox).ToString() & "," & (cellY + oy).ToString()
                    If Not grid.ContainsKey(key) Then Continue For

                    For Each segIndex As Integer In grid(key)
                        If segIndex = ownIndex Then Continue For

                        Dim c As P2 = ClosestPointOnSegment(p, segs(segIndex))
                        Dim dcur As Double = Dist(p, c)
                        ' Targets within 1.5·tol already touch the endpoint and are skipped. Any
                        ' other target must beat the current best, which starts at reach.
                        If dcur <= tol * 1.5 OrElse dcur >= bestDist Then Continue For

                        Dim probe As New P2((p.X + c.X) / 2, (p.Y + c.Y) / 2)

                        If InsideAny(probe, boundaries) OrElse InsideAny(p, boundaries) OrElse InsideAny(c, boundaries) Then
                            bestDist = dcur
                            best = c
                        End If
                    Next
                Next
            Next

            If Not best Is Nothing Then
                Dim marker As String = PKey(p, tol) & ">" & PKey(best, tol)
                If Not connected.Contains(marker) AndAlso Dist(p, best) > tol Then
                    res.Add(New Seg2(p, best))
                    connected.Add(marker)
                    added += 1
                End If
            End If
        Next

        If added > 0 Then Log("Junction reinforcement helpers added: " & added.ToString())

        Return RemoveTinyAndDuplicateSegments(res, tol * 0.25)
    End Function

    ''' <summary>
    ''' Solves p + t·v = A + u·(B - A) with 2D cross products: denom is v × (B - A), t = (A - p) ×
    ''' (B - A) / denom and u = (A - p) × v / denom. Nearly parallel lines (|denom| below 1e-10)
    ''' return False. A hit needs t ≥ -tol and u within [-tol, 1 + tol], and with a unit v, t is the
    ''' distance along the ray.
    ''' </summary>
    Private Function RaySegmentIntersection(p As P2, vx As Double, vy As Double, s As Seg2, ByRef hit As P2, ByRef rayT As Double, tol As Double) As Boolean
        Dim ex As Double = s.B.X - s.A.X
        Dim ey As Double = s.B.Y - s.A.Y
        Dim denom As Double = vx * ey - vy * ex

        If Math.Abs(denom) < 0.0000000001 Then Return False

        Dim wx As Double = s.A.X - p.X
        Dim wy As Double = s.A.Y - p.Y
        Dim t As Double = (wx * ey - wy * ex) / denom
        Dim u As Double = (wx * vy - wy * vx) / denom

        If t < -tol OrElse u < -tol OrElse u > 1.0 + tol Then Return False

        rayT = t
        hit = New P2(p.X + vx * t, p.Y + vy * t)

        Return True
    End Function

    ' =========================================================
    ' CUT-EDGE BARRIER TOPOLOGY
    ' =========================================================

    Private Function BuildCutEdgeTopology(raw As List(Of Seg2), boundaries As List(Of List(Of P2)), tol As Double, reach As Double, grid As Double) As List(Of Seg2)
        ' Marks long interior dividers as cut edges and links each of their ends to the nearest
        ' nearby barrier. Candidates and connector targets are both searched in raw, while new
        ' connectors go into res, so a connector added for one end is never the target of another.
        If raw Is Nothing OrElse raw.Count = 0 Then Return raw

        Dim res As New List(Of Seg2)(raw)
        Dim candidates As List(Of Seg2) = DetectCutEdgeCandidates(raw, boundaries, tol, reach)
        Dim added As Integer = 0

        For Each cut As Seg2 In candidates
            added += AddCutEdgeEndpointConnector(cut.A, cut, raw, res, boundaries, tol, reach, grid)
            added += AddCutEdgeEndpointConnector(cut.B, cut, raw, res, boundaries, tol, reach, grid)
        Next

        If candidates.Count > 0 Then Log("Cut-edge candidates detected: " & candidates.Count.ToString())
        If added > 0 Then Log("Cut-edge endpoint connectors added: " & added.ToString())

        Return RemoveTinyAndDuplicateSegments(res, tol * 0.25)
    End Function

    Private Function DetectCutEdgeCandidates(segs As List(Of Seg2), boundaries As List(Of List(Of P2)), tol As Double, reach As Double) As List(Of Seg2)
        Dim result As New List(Of Seg2)
        If segs Is Nothing Then Return result

        ' Only segments at least max(20·tol, 0.2·reach) long qualify; tol 0.001 and reach 0.5 give
        ' 0.1. A candidate also needs its midpoint inside a boundary and must not run along a
        ' boundary edge within 4·tol. At least one of its ends must be near another segment.
        Dim longLineMinimum As Double = Math.Max(tol * 20.0, reach * 0.2)

        For Each s As Seg2 In segs
            If Dist(s.A, s.B) < longLineMinimum Then Continue For

            Dim mid As New P2((s.A.X + s.B.X) / 2, (s.A.Y + s.B.Y) / 2)
            If Not InsideAny(mid, boundaries) Then Continue For

            Dim liesOnBoundary As Boolean = False
            For Each poly As List(Of P2) In boundaries
                If SegmentMostlyOnPolygonBoundary(s, poly, tol * 4.0) Then
                    liesOnBoundary = True
                    Exit For
                End If
            Next
            If liesOnBoundary Then Continue For

            Dim nearA As Boolean = HasNearbyBarrierPoint(s.A, s, segs, tol, reach)
            Dim nearB As Boolean = HasNearbyBarrierPoint(s.B, s, segs, tol, reach)

            If nearA OrElse nearB Then
                result.Add(s)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' True when some other segment has its nearest point more than 1.5·tol and at most max(reach,
    ''' 50·tol) away from p, or passes through p within 3·tol by PointOnSeg. Copies of own within
    ''' tol, in either direction, are skipped. Both near misses and actual touches therefore count
    ''' as a barrier.
    ''' </summary>
    Private Function HasNearbyBarrierPoint(p As P2, own As Seg2, segs As List(Of Seg2), tol As Double, reach As Double) As Boolean
        Dim searchDistance As Double = Math.Max(reach, tol * 50.0)

        For Each s As Seg2 In segs
            If Object.ReferenceEquals(s, own) Then Continue For
            If SameSegment(s, own, tol) Then Continue For

            Dim c As P2 = ClosestPointOnSegment(p, s)
            Dim d As Double = Dist(p, c)

            If d <= searchDistance Then
                If d > tol * 1.5 Then Return True
            End If

            If PointOnSeg(p, s, tol * 3.0) Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' Returns 0 as soon as any other raw segment lies within 1.5·tol of p, since that end is
    ''' already attached. Otherwise it connects p to the nearest point on another raw segment closer
    ''' than max(reach, 50·tol), provided the probe midpoint or the target lies inside a boundary.
    ''' It returns 1 when a segment was added.
    ''' </summary>
    Private Function AddCutEdgeEndpointConnector(p As P2, own As Seg2, raw As List(Of Seg2), res As List(Of Seg2), boundaries As List(Of List(Of P2)), tol As Double, reach As Double, grid As Double) As Integer
        Dim bestPoint As P2 = Nothing
        Dim bestDistance As Double = Math.Max(reach, tol * 50.0)

        For Each s As Seg2 In raw
            If SameSegment(s, own, tol) Then Continue For

            Dim c As P2 = ClosestPointOnSegment(p, s)
            Dim d As Double = Dist(p, c)

            If d <= tol * 1.5 Then Return 0
            If d >= bestDistance Then Continue For

            Dim probe As New P2((p.X + c.X) / 2, (p.Y + c.Y) / 2)

            If InsideAny(probe, boundaries) OrElse InsideAny(c, boundaries) Then
                bestDistance = d
                bestPoint = c
            End If
        Next

        If bestPoint Is Nothing Then Return 0
        If Dist(p, bestPoint) <= tol Then Return 0

        res.Add(New Seg2(p, bestPoint))
        Return 1
    End Function

    ''' <summary>
    ''' True when the endpoints match within tol in the same or the opposite order, so direction is
    ''' ignored.
    ''' </summary>
    Private Function SameSegment(a As Seg2, b As Seg2, tol As Double) As Boolean
        Return (Dist(a.A, b.A) <= tol AndAlso Dist(a.B, b.B) <= tol) _
            OrElse (Dist(a.A, b.B) <= tol AndAlso Dist(a.B, b.A) <= tol)
    End Function

    ''' <summary>
    ''' Returns each segment cut into pieces at every crossing or touch with another segment. Each
    ''' original starts with its own two endpoints as split points, segments sharing a hash-grid
    ''' bucket are tested in pairs, and each intersection is recorded on both. The points on a
    ''' segment are then deduplicated within tol, sorted along it and joined in order. Example:
    ''' (0,0)-(10,0) crossed at x = 3 and x = 7 gives 0-3, 3-7 and 7-10.
    ''' </summary>
    Private Function SplitSegmentsFast(raw As List(Of Seg2), tol As Double, grid As Double) As List(Of Seg2)
        Dim byIndex As New Dictionary(Of Integer, List(Of P2))

        For i As Integer = 0 To raw.Count - 1
            byIndex(i) = New List(Of P2) From {raw(i).A, raw(i).B}
        Next

        Dim gridMap As New Dictionary(Of String, List(Of Integer))

        For i As Integer = 0 To raw.Count - 1
            For Each key As String In SegmentGridKeys(raw(i), grid)
                If Not gridMap.ContainsKey(key) Then gridMap.Add(key, New List(Of Integer))
                gridMap(key).Add(i)
            Next
        Next

        ' Two segments often share several buckets; the ordered "a:b" key makes sure each pair is
        ' tested once.
        Dim checked As New HashSet(Of String)

        For Each kvp As KeyValuePair(Of String, List(Of Integer)) In gridMap
            Dim bucket As List(Of Integer) = kvp.Value

            For i As Integer = 0 To bucket.Count - 1
                For j As Integer = i + 1 To bucket.Count - 1
                    Dim a As Integer = bucket(i)
                    Dim b As Integer = bucket(j)
                    Dim pk As String = If(a < b, a.ToString() & ":" & b.ToString(), b.ToString() & ":" & a.ToString())

                    If checked.Contains(pk) Then Continue For
                    checked.Add(pk)

                    Dim ip As P2 = Nothing

                    If IntersectSegments(raw(a), raw(b), ip, tol) Then
                        byIndex(a).Add(ip)
                        byIndex(b).Add(ip)
                    Else
                        ' Important: do not use an expanded bounding-box fallback here.
                        ' That would invent large fake intersection points across serial/parallel
                        ' divider lines and create exactly the cell-size binding problem seen in heavy plans.
                        AddEndpointTouchSplitPoints(raw(a), raw(b), byIndex(a), byIndex(b), tol)
                    End If
                Next
            Next
        Next

        Dim res As New List(Of Seg2)

        For i As Integer = 0 To raw.Count - 1
            ' UniquePoints keeps the first of near-coincident points, and the original endpoints
            ' were added first, so split points near an end collapse onto the exact endpoint.
            ' Pieces of length 0.1·tol or less are skipped.
            Dim pts As List(Of P2) = UniquePoints(byIndex(i), tol)
            Dim baseSeg As Seg2 = raw(i)
            pts.Sort(Function(p, q) ParamOnSeg(baseSeg, p).CompareTo(ParamOnSeg(baseSeg, q)))

            For j As Integer = 0 To pts.Count - 2
                If Dist(pts(j), pts(j + 1)) > tol * 0.1 Then
                    res.Add(New Seg2(pts(j), pts(j + 1)))
                End If
            Next
        Next

        Return RemoveTinyAndDuplicateSegments(res, tol * 0.25)
    End Function

    ''' <summary>
    ''' Records the ends of one segment that lie on the other as split points of that other segment.
    ''' Example: for collinear (0,0)-(10,0) and (4,0)-(12,0), where IntersectSegments finds no
    ''' crossing, (4,0) splits the first and (10,0) splits the second. The shared 4-10 piece is
    ''' later removed as a duplicate.
    ''' </summary>
    Private Sub AddEndpointTouchSplitPoints(a As Seg2, b As Seg2, ptsA As List(Of P2), ptsB As List(Of P2), tol As Double)
        If PointOnSeg(a.A, b, tol) Then ptsB.Add(a.A)
        If PointOnSeg(a.B, b, tol) Then ptsB.Add(a.B)
        If PointOnSeg(b.A, a, tol) Then ptsA.Add(b.A)
        If PointOnSeg(b.B, a, tol) Then ptsA.Add(b.B)
    End Sub

    ''' <summary>
    ''' Returns "x,y" bucket keys covering the segment's bounding box, widened by one cell on every
    ''' side. Example: grid 2 and segment (0,0)-(3,1) cover x cells -1..2 and y cells -1..1, twelve
    ''' keys. When the box would need more than 2500 cells, as for a long diagonal, the segment is
    ''' sampled instead and the 3×3 cells around each sample are used.
    ''' </summary>
    Private Function SegmentGridKeys(s As Seg2, grid As Double) As List(Of String)
        Dim minX As Double = Math.Min(s.A.X, s.B.X)
        Dim maxX As Double = Math.Max(s.A.X, s.B.X)
        Dim minY As Double = Math.Min(s.A.Y, s.B.Y)
        Dim maxY As Double = Math.Max(s.A.Y, s.B.Y)

        Dim gx1 As Integer = CInt(Math.Floor(minX / grid)) - 1
        Dim gx2 As Integer = CInt(Math.Floor(maxX / grid)) + 1
        Dim gy1 As Integer = CInt(Math.Floor(minY / grid)) - 1
        Dim gy2 As Integer = CInt(Math.Floor(maxY / grid)) + 1

        ' The counts are multiplied as Long, so a very large bounding box cannot overflow Integer
        ' arithmetic in the product.
        Dim cellsX As Long = CLng(gx2) - CLng(gx1) + 1L
        Dim cellsY As Long = CLng(gy2) - CLng(gy1) + 1L

        If cellsX * cellsY > 2500L Then
            Dim result As New HashSet(Of String)()
            ' One sample interval per grid length, at least 10 and at most 2500. A segment 100
            ' units long with grid 2 gives 50 intervals and 51 samples.
            Dim sampleCount As Integer = CInt(Math.Min(2500.0, Math.Max(10.0, Math.Ceiling(Math.Sqrt(((s.B.X - s.A.X) * (s.B.X - s.A.X)) + ((s.B.Y - s.A.Y) * (s.B.Y - s.A.Y))) / Math.Max(grid, 0.000001)))))

            For i As Integer = 0 To sampleCount
                Dim t As Double = i / sampleCount
                Dim sx As Double = s.A.X + (s.B.X - s.A.X) * t
                Dim sy As Double = s.A.Y + (s.B.Y - s.A.Y) * t
                Dim cx As Integer = CInt(Math.Floor(sx / grid))
                Dim cy As Integer = CInt(Math.Floor(sy / grid))

                For ox As Integer = -1 To 1
                    For oy As Integer = -1 To 1
                        result.Add((cx + ox).ToString() & "," & (cy + oy).ToString())
                    Next
                Next
            Next

            Return result.ToList()
        End If

        Dim keys As New List(Of String)

        For gx As Integer = gx1 To gx2
            For gy As Integer = gy1 To gy2
                keys.Add(gx.ToString() & "," & gy.ToString())
            Next
        Next

        Return keys
    End Function


    ''' <summary>
    ''' Traces the bounded faces of the segment graph. Endpoints are merged into nodes by PKey and
    ''' the neighbours of each node are sorted by angle. Each directed edge is walked once: arriving
    ''' at a node, the walk leaves by the neighbour just before the one it came from in
    ''' counter-clockwise order. Bounded faces come out counter-clockwise with positive area, so the
    ''' sign test drops the outer face of each connected piece.
    ''' </summary>
    Private Function BuildFaces(segs As List(Of Seg2), tol As Double) As List(Of List(Of P2))
        Dim nodeMap As New Dictionary(Of String, Integer)
        Dim pts As New List(Of P2)
        Dim graph As New Dictionary(Of Integer, List(Of Integer))

        For Each s As Seg2 In segs
            Dim a As Integer = NodeId(s.A, tol, nodeMap, pts)
            Dim b As Integer = NodeId(s.B, tol, nodeMap, pts)

            If a = b Then Continue For
            If Not graph.ContainsKey(a) Then graph(a) = New List(Of Integer)
            If Not graph.ContainsKey(b) Then graph(b) = New List(Of Integer)

            If Not graph(a).Contains(b) Then graph(a).Add(b)
            If Not graph(b).Contains(a) Then graph(b).Add(a)
        Next

        ' Sorting by Atan2 orders the neighbours counter-clockwise starting just past the negative
        ' X direction. The index-minus-one step below relies on this order.
        For Each kvp As KeyValuePair(Of Integer, List(Of Integer)) In graph
            Dim center As Integer = kvp.Key

            kvp.Value.Sort(Function(i, j)
                               Dim a1 As Double = Math.Atan2(pts(i).Y - pts(center).Y, pts(i).X - pts(center).X)
                               Dim a2 As Double = Math.Atan2(pts(j).Y - pts(center).Y, pts(j).X - pts(center).X)
                               Return a1.CompareTo(a2)
                           End Function)
        Next

        ' Marking each traversed directed edge keeps a face from being traced again starting from
        ' another of its edges.
        Dim usedDir As New HashSet(Of String)
        Dim faces As New List(Of List(Of P2))

        For Each startNode As Integer In New List(Of Integer)(graph.Keys)
            For Each n As Integer In graph(startNode)
                Dim key As String = DKey(startNode, n)
                If usedDir.Contains(key) Then Continue For

                Dim ids As New List(Of Integer)
                Dim prev As Integer = startNode
                Dim cur As Integer = n
                Dim guard As Integer = 0

                While guard < 50000
                    guard += 1

                    usedDir.Add(DKey(prev, cur))
                    ids.Add(prev)

                    If Not graph.ContainsKey(cur) Then Exit While

                    Dim nbs As List(Of Integer) = graph(cur)
                    Dim idx As Integer = nbs.IndexOf(prev)
                    If idx < 0 Then Exit While

                    ' Index minus one, wrapping to the last neighbour, picks the next edge
                    ' clockwise from the reverse edge, which keeps the face on the left of the
                    ' walk. The guard ends any walk after 50000 steps.
                    Dim ni As Integer = idx - 1
                    If ni < 0 Then ni = nbs.Count - 1

                    Dim nextNode As Integer = nbs(ni)
                    prev = cur
                    cur = nextNode

                    If prev = startNode AndAlso cur = n Then Exit While
                End While

                If ids.Count >= 3 Then
                    Dim poly As New List(Of P2)
                    For Each id As Integer In ids
                        poly.Add(pts(id))
                    Next

                    ' A dead-end edge is walked out and back inside the face around it, so such
                    ' faces repeat nodes. The positive-area test keeps bounded faces and discards
                    ' outer ones.
                    If Area(poly) > 0 Then faces.Add(poly)
                End If
            Next
        Next

        Return RemoveDuplicateFaces(faces, tol)
    End Function

    ''' <summary>
    ''' Keeps cells whose absolute area is at least minArea and, when only-inside is on, whose
    ''' vertex-average centroid lies inside some boundary polygon.
    ''' </summary>
    Private Function FilterCells(cells As List(Of List(Of P2)), minArea As Double, boundaries As List(Of List(Of P2))) As List(Of List(Of P2))
        Dim res As New List(Of List(Of P2))

        For Each c As List(Of P2) In cells
            If Math.Abs(Area(c)) < minArea Then Continue For

            Dim mid As P2 = Centroid(c)
            If Not GetCheckSafe(chkOnlyInsideBoundary, True) OrElse InsideAny(mid, boundaries) Then res.Add(c)
        Next

        Return res
    End Function

    ''' <summary>
    ''' Processes cells from smallest to largest. A cell is dropped when an already kept cell has
    ''' nearly the same area (relative difference below 2%) and contains its centroid, so a region
    ''' found twice survives once. Example: areas 10.0 and 10.1 differ by 0.1/10.1 ≈ 1%, so the
    ''' larger is dropped if its centroid lies inside the smaller.
    ''' </summary>
    Private Function SmartCellFilter(cells As List(Of List(Of P2)), boundaries As List(Of List(Of P2))) As List(Of List(Of P2))
        Dim sorted As List(Of List(Of P2)) = cells.OrderBy(Function(c) Math.Abs(Area(c))).ToList()
        Dim res As New List(Of List(Of P2))

        For Each c As List(Of P2) In sorted
            Dim a As Double = Math.Abs(Area(c))
            Dim cen As P2 = Centroid(c)

            Dim duplicate As Boolean = False

            For Each old As List(Of P2) In res
                Dim oa As Double = Math.Abs(Area(old))
                If Math.Abs(a - oa) / Math.Max(a, oa) < 0.02 AndAlso InsidePoly(cen, old) Then
                    duplicate = True
                    Exit For
                End If
            Next

            If Not duplicate Then res.Add(c)
        Next

        Return res
    End Function

    ' =========================================================
    ' FINAL SUBDIVISION PASS
    ' Reuses the same strict split logic but runs iteratively after the
    ' initial cell detection, so every topologically separated divider cell
    ' is subdivided only if its vector divider lines cleanly intersect and
    ' split the polygon into two independent cells.
    ' =========================================================

    Private Function FinalSubdivisionPass(cells As List(Of List(Of P2)), dividerSegments As List(Of Seg2), tol As Double, minArea As Double) As List(Of List(Of P2))
        ' Runs up to four rounds. In each round, each cell of at least 2·minArea is split at most
        ' once, by the first divider piece whose midpoint lies inside it and whose two ends lie on
        ' its boundary within 3·tol. A split counts only when both halves reach minArea and
        ' neither keeps 99.5% or more of the original area. Rounds stop early when nothing
        ' changes.
        Dim result As New List(Of List(Of P2))

        For Each c As List(Of P2) In cells
            If c Is Nothing OrElse c.Count < 3 Then Continue For
            result.Add(ClonePoly(c))
        Next

        Dim maxRounds As Integer = 4
        Dim splits As Integer = 0

        For round As Integer = 1 To maxRounds
            Dim changed As Boolean = False
            Dim nextCells As New List(Of List(Of P2))

            For Each cell As List(Of P2) In result
                Dim wasSplit As Boolean = False
                Dim originalArea As Double = Math.Abs(Area(cell))

                ' A cell below 2·minArea cannot split into two halves of at least minArea each, so
                ' it passes through unchanged.
                If originalArea < minArea * 2.0 Then
                    nextCells.Add(cell)
                    Continue For
                End If

                For Each s As Seg2 In dividerSegments
                    If Dist(s.A, s.B) <= tol * 3.0 Then Continue For

                    Dim mid As New P2((s.A.X + s.B.X) / 2, (s.A.Y + s.B.Y) / 2)
                    If Not InsidePoly(mid, cell) Then Continue For

                    ' Both ends must touch the cell's boundary; a piece ending inside the cell
                    ' cannot cut it in two.
                    Dim aOn As Boolean = PointOnPolygonBoundary(s.A, cell, tol * 3.0)
                    Dim bOn As Boolean = PointOnPolygonBoundary(s.B, cell, tol * 3.0)
                    If Not aOn OrElse Not bOn Then Continue For

                    Dim halves As List(Of List(Of P2)) = SplitPolygonByDivider(cell, s.A, s.B, tol * 3.0, minArea)
                    If halves Is Nothing OrElse halves.Count <> 2 Then Continue For

                    Dim area1 As Double = Math.Abs(Area(halves(0)))
                    Dim area2 As Double = Math.Abs(Area(halves(1)))
                    If area1 < minArea OrElse area2 < minArea Then Continue For
                    ' A half keeping 99.5% or more of the area means the divider only shaved off a
                    ' sliver, and that does not count as a split.
                    If area1 >= originalArea * 0.995 OrElse area2 >= originalArea * 0.995 Then Continue For

                    nextCells.Add(EnsureCcw(halves(0)))
                    nextCells.Add(EnsureCcw(halves(1)))
                    wasSplit = True
                    changed = True
                    splits += 1
                    Exit For
                Next

                If Not wasSplit Then nextCells.Add(cell)
            Next

            result = nextCells
            If Not changed Then Exit For
        Next

        If splits > 0 Then Log("Final subdivision splits applied: " & splits.ToString())
        Return RemoveDuplicateFaces(result, tol)
    End Function

    Private Function ClonePoly(poly As List(Of P2)) As List(Of P2)
        Dim res As New List(Of P2)

        For Each p As P2 In poly
            res.Add(New P2(p.X, p.Y))
        Next

        Return res
    End Function

    Private Function PointOnPolygonBoundary(p As P2, poly As List(Of P2), tol As Double) As Boolean
        For i As Integer = 0 To poly.Count - 1
            Dim s As New Seg2(poly(i), poly((i + 1) Mod poly.Count))
            If PointOnSeg(p, s, tol) Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' Inserts a and b into the vertex sequence on the edges they lie on, then walks forward from a
    ''' to b and from b to a, giving two polygons that share the divider. Example: square
    ''' (0,0),(4,0),(4,4),(0,4) with a = (2,0) and b = (2,4) gives the sequence
    ''' (0,0),(2,0),(4,0),(4,4),(2,4),(0,4), indexes 1 and 4, and halves (2,0),(4,0),(4,4),(2,4) and
    ''' (2,4),(0,4),(0,0),(2,0), each of area 8.
    ''' </summary>
    Private Function SplitPolygonByDivider(poly As List(Of P2), a As P2, b As P2, tol As Double, minArea As Double) As List(Of List(Of P2))
        Dim seq As New List(Of P2)
        Dim aIndex As Integer = -1
        Dim bIndex As Integer = -1

        For i As Integer = 0 To poly.Count - 1
            Dim p As P2 = poly(i)
            Dim q As P2 = poly((i + 1) Mod poly.Count)

            AddPointToSequence(seq, New P2(p.X, p.Y), tol)

            Dim edge As New Seg2(p, q)
            If PointOnSeg(a, edge, tol) Then AddPointToSequence(seq, New P2(a.X, a.Y), tol)
            If PointOnSeg(b, edge, tol) Then AddPointToSequence(seq, New P2(b.X, b.Y), tol)
        Next

        ' Fewer than four sequence points cannot form two polygons of at least three points each.
        If seq.Count < 4 Then Return Nothing

        For i As Integer = 0 To seq.Count - 1
            If Dist(seq(i), a) <= tol Then aIndex = i
            If Dist(seq(i), b) <= tol Then bIndex = i
        Next

        If aIndex < 0 OrElse bIndex < 0 OrElse aIndex = bIndex Then Return Nothing
        ' Adjacent indexes, including the wrap from last to first, mean the divider runs along an
        ' existing edge and cuts nothing off.
        If Math.Abs(aIndex - bIndex) = 1 OrElse Math.Abs(aIndex - bIndex) = seq.Count - 1 Then Return Nothing

        Dim part1 As New List(Of P2)
        Dim idx As Integer = aIndex
        Do
            part1.Add(New P2(seq(idx).X, seq(idx).Y))
            If idx = bIndex Then Exit Do
            idx = (idx + 1) Mod seq.Count
        Loop While part1.Count <= seq.Count + 2
        If idx <> bIndex Then Return Nothing

        Dim part2 As New List(Of P2)
        idx = bIndex
        Do
            part2.Add(New P2(seq(idx).X, seq(idx).Y))
            If idx = aIndex Then Exit Do
            idx = (idx + 1) Mod seq.Count
        Loop While part2.Count <= seq.Count + 2
        If idx <> aIndex Then Return Nothing

        part1 = CleanPoly(part1, tol)
        part2 = CleanPoly(part2, tol)

        If part1.Count < 3 OrElse part2.Count < 3 Then Return Nothing
        If Math.Abs(Area(part1)) < minArea OrElse Math.Abs(Area(part2)) < minArea Then Return Nothing

        Return New List(Of List(Of P2)) From {part1, part2}
    End Function

    Private Sub AddPointToSequence(seq As List(Of P2), p As P2, tol As Double)
        If seq.Count = 0 OrElse Dist(seq(seq.Count - 1), p) > tol Then seq.Add(p)
    End Sub

    ''' <summary>
    ''' Drops any point within tol of the previous kept point, and the last point if it coincides
    ''' with the first. The polygon is left with no near-zero-length edges and no repeated closing
    ''' vertex.
    ''' </summary>
    Private Function CleanPoly(poly As List(Of P2), tol As Double) As List(Of P2)
        Dim res As New List(Of P2)

        For Each p As P2 In poly
            If res.Count = 0 OrElse Dist(res(res.Count - 1), p) > tol Then res.Add(p)
        Next

        If res.Count > 1 AndAlso Dist(res(0), res(res.Count - 1)) <= tol Then
            res.RemoveAt(res.Count - 1)
        End If

        Return res
    End Function

    ' =========================================================
    ' SECOND PASS RESCAN
    ' No rectangle patching. It reruns the same faceless-polygonize logic
    ' on the already split divider segments and adds only exact missing
    ' vector cells that are not already covered by first-pass cells.
    ' =========================================================

    Private Function AddSecondPassRescanCells(existingCells As List(Of List(Of P2)), splitSegments As List(Of Seg2), boundaries As List(Of List(Of P2)), minArea As Double, tol As Double) As List(Of List(Of P2))
        ' Rebuilds faces from the same split segments with a looser area limit. It adds only
        ' candidates that no existing cell already covers and that do not look like a large parent
        ' over several cells. Example: minArea 0.00001 and tol 0.001 give cleanMinArea =
        ' max(0.0000025, 0.000005) = 0.000005.
        Dim result As New List(Of List(Of P2))

        If existingCells IsNot Nothing Then
            For Each c As List(Of P2) In existingCells
                If c IsNot Nothing AndAlso c.Count >= 3 Then result.Add(c)
            Next
        End If

        If splitSegments Is Nothing OrElse splitSegments.Count = 0 Then Return result

        Log("Second-pass rescan started. No rectangle/grid patching will be used.")

        Dim rescanned As List(Of List(Of P2)) = BuildFaces(splitSegments, tol)
        Dim cleanMinArea As Double = Math.Max(minArea * 0.25, tol * tol * 5.0)
        rescanned = FilterCells(rescanned, cleanMinArea, boundaries)

        Dim addedCount As Integer = 0

        For Each candidate As List(Of P2) In rescanned
            If candidate Is Nothing OrElse candidate.Count < 3 Then Continue For
            If Math.Abs(Area(candidate)) < cleanMinArea Then Continue For

            Dim mid As P2 = Centroid(candidate)
            If GetCheckSafe(chkOnlyInsideBoundary, True) AndAlso Not InsideAny(mid, boundaries) Then Continue For
            If IsCellAlreadyCovered(candidate, result, tol) Then Continue For
            If IsSuspiciousLargeParentPatch(candidate, result, boundaries) Then Continue For

            result.Add(EnsureCcw(candidate))
            addedCount += 1
        Next

        Log("Second-pass rescan added missing vector cells: " & addedCount.ToString())
        Return RemoveDuplicateFaces(result, tol)
    End Function

    ''' <summary>
    ''' A candidate counts as covered in two cases. An existing cell within 2% of its area contains
    ''' its centroid or has a centroid within 5·tol of it. Or an existing cell contains its centroid
    ''' and the candidate is at most 98% of that cell's area, which makes it a fragment of that
    ''' cell.
    ''' </summary>
    Private Function IsCellAlreadyCovered(candidate As List(Of P2), existingCells As List(Of List(Of P2)), tol As Double) As Boolean
        Dim cenCandidate As P2 = Centroid(candidate)
        Dim areaCandidate As Double = Math.Abs(Area(candidate))

        For Each old As List(Of P2) In existingCells
            If old Is Nothing OrElse old.Count < 3 Then Continue For

            Dim areaOld As Double = Math.Abs(Area(old))

            If areaCandidate > 0 AndAlso Math.Abs(areaOld - areaCandidate) / Math.Max(areaOld, areaCandidate) < 0.02 Then
                If InsidePoly(cenCandidate, old) OrElse Dist(cenCandidate, Centroid(old)) <= tol * 5.0 Then Return True
            End If

            If InsidePoly(cenCandidate, old) AndAlso areaCandidate <= areaOld * 0.98 Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' Rejects a candidate with zero area, one larger than 80% of any boundary polygon, and one
    ''' that contains the centroids of three or more existing cells, since such a face encloses
    ''' cells already produced.
    ''' </summary>
    Private Function IsSuspiciousLargeParentPatch(candidate As List(Of P2), existingCells As List(Of List(Of P2)), boundaries As List(Of List(Of P2))) As Boolean
        Dim areaCandidate As Double = Math.Abs(Area(candidate))
        If areaCandidate <= 0 Then Return True

        For Each b As List(Of P2) In boundaries
            Dim ba As Double = Math.Abs(Area(b))
            If ba > 0 AndAlso areaCandidate > ba * 0.8 Then Return True
        Next

        Dim cen As P2 = Centroid(candidate)
        Dim containedCount As Integer = 0

        For Each old As List(Of P2) In existingCells
            If old Is Nothing OrElse old.Count < 3 Then Continue For

            Dim oc As P2 = Centroid(old)
            If InsidePoly(oc, candidate) Then
                containedCount += 1
                If containedCount >= 3 Then Return True
            End If
        Next

        Return False
    End Function

    ' =========================================================
    ' LOCAL RE-POLYGONIZER
    ' It rechecks already detected big/merged cells inside their own polygon,
    ' adds missing local vector divider lines, and then reruns the same
    ' faceless polygonize logic inside that cell. No global redraw patching.
    ' =========================================================

    Private Function LocalRePolygonizer(cells As List(Of List(Of P2)), sourceSegments As List(Of Seg2), boundaries As List(Of List(Of P2)), tol As Double, minArea As Double) As List(Of List(Of P2))
        ' Runs up to two passes. Each cell that TryLocalSplitCell manages to divide is replaced by
        ' the parts, but only when their total area is at least 35% of the cell. Example: a cell
        ' of area 10 whose parts add up to 3 is kept whole, while parts adding up to 4 replace it,
        ' and area the parts do not cover leaves the list. The second pass retries the whole list,
        ' new parts included, and runs only if the first pass split something.
        If cells Is Nothing OrElse cells.Count = 0 Then Return cells
        If sourceSegments Is Nothing OrElse sourceSegments.Count = 0 Then Return cells

        Dim result As New List(Of List(Of P2))(cells)
        Dim totalSplits As Integer = 0
        Dim passIndex As Integer = 1
        Dim maxPasses As Integer = 2

        Do
            Dim nextCells As New List(Of List(Of P2))
            Dim splitsThisPass As Integer = 0

            For Each cell As List(Of P2) In result
                If CancelRequested Then Return result

                If cell Is Nothing OrElse cell.Count < 3 Then Continue For

                Dim splitResult As List(Of List(Of P2)) = TryLocalSplitCell(cell, sourceSegments, boundaries, tol, minArea)

                If splitResult IsNot Nothing AndAlso splitResult.Count >= 2 Then
                    Dim original As Double = Math.Abs(Area(cell))
                    Dim splitTotal As Double = 0
                    For Each sc As List(Of P2) In splitResult
                        splitTotal += Math.Abs(Area(sc))
                    Next

                    If original > 0 AndAlso splitTotal >= original * 0.35 Then
                        For Each c As List(Of P2) In splitResult
                            nextCells.Add(c)
                        Next
                        splitsThisPass += 1
                    Else
                        nextCells.Add(cell)
                    End If
                Else
                    nextCells.Add(cell)
                End If
            Next

            result = RemoveDuplicateFaces(nextCells, tol)
            totalSplits += splitsThisPass
            Log("Local Re-Polygonizer pass " & passIndex.ToString() & ": merged cells split = " & splitsThisPass.ToString() & ", cells now = " & result.Count.ToString())

            If splitsThisPass = 0 Then Exit Do
            passIndex += 1
        Loop While passIndex <= maxPasses

        If totalSplits > 0 Then
            Log("Local Re-Polygonizer completed. Total split operations: " & totalSplits.ToString())
        Else
            Log("Local Re-Polygonizer completed. No additional merged cells found.")
        End If

        Return result
    End Function

    ''' <summary>
    ''' Rebuilds a small planar graph inside one cell from its edges plus the source pieces whose
    ''' midpoint lies inside and that do not run along its boundary. That set is healed and bridged
    ''' with the cell as the only boundary, split on a grid sized to the cell and traced into faces.
    ''' Nothing is returned for cells up to 10·minArea, when no interior piece exists, or when fewer
    ''' than two usable faces result.
    ''' </summary>
    Private Function TryLocalSplitCell(cell As List(Of P2), sourceSegments As List(Of Seg2), boundaries As List(Of List(Of P2)), tol As Double, minArea As Double) As List(Of List(Of P2))
        Dim cellArea As Double = Math.Abs(Area(cell))
        If cellArea <= minArea * 10.0 Then Return Nothing

        ' Local segment set = boundary edges of cell + drawing segments inside cell.
        Dim localSegs As New List(Of Seg2)
        For i As Integer = 0 To cell.Count - 1
            localSegs.Add(New Seg2(cell(i), cell((i + 1) Mod cell.Count)))
        Next

        Dim added As Integer = 0
        For Each s As Seg2 In sourceSegments
            Dim probe As New P2((s.A.X + s.B.X) / 2.0, (s.A.Y + s.B.Y) / 2.0)
            If InsidePoly(probe, cell) AndAlso Not SegmentMostlyOnPolygonBoundary(s, cell, tol * 3.0) Then
                If Dist(s.A, s.B) > tol * 2.0 Then
                    localSegs.Add(s)
                    added += 1
                End If
            End If
        Next

        If added = 0 Then Return Nothing

        localSegs = RemoveTinyAndDuplicateSegments(localSegs, tol * 0.25)
        ' Healing uses 2·tol and the bridging reach is at least 50·tol, with a bucket size of at
        ' least 0.1. All of these are independent of the global grid.
        localSegs = HealOpenEndpoints(localSegs, tol * 2.0, New List(Of List(Of P2)) From {cell})
        localSegs = BridgeDanglingEndpointsToNearbySegments(localSegs, tol * 2.0, Math.Max(splitterReach, tol * 50.0), New List(Of List(Of P2)) From {cell}, Math.Max(tol * 100.0, 0.1))

        Dim localGrid As Double = EstimateLocalGrid(cell, localSegs, tol)
        Dim localSplit As List(Of Seg2) = SplitSegmentsFast(localSegs, tol, localGrid)
        Dim localFaces As List(Of List(Of P2)) = BuildFaces(localSplit, tol)
        localFaces = FilterLocalFacesInsideCell(localFaces, cell, minArea, tol)

        If localFaces.Count < 2 Then Return Nothing

        Dim clean As New List(Of List(Of P2))
        For Each f As List(Of P2) In localFaces
            Dim a As Double = Math.Abs(Area(f))
            If a < minArea Then Continue For
            ' A face above 98% of the cell's area is the cell itself traced again, so it does not
            ' count as a part.
            If a > cellArea * 0.98 Then Continue For
            clean.Add(f)
        Next

        If clean.Count < 2 Then Return Nothing
        Return clean
    End Function

    ''' <summary>
    ''' Keeps faces of at least minArea whose centroid lies inside the cell and whose vertices lie
    ''' mostly inside or on it: at least max(2, ceil(0.6·n)), so a 5-vertex face needs 3. Vertices
    ''' on the cell's edges are counted through PointNearPolygonBoundary, because the crossing test
    ''' in InsidePoly is unreliable for points exactly on an edge.
    ''' </summary>
    Private Function FilterLocalFacesInsideCell(faces As List(Of List(Of P2)), cell As List(Of P2), minArea As Double, tol As Double) As List(Of List(Of P2))
        Dim result As New List(Of List(Of P2))

        For Each f As List(Of P2) In faces
            If f Is Nothing OrElse f.Count < 3 Then Continue For
            If Math.Abs(Area(f)) < minArea Then Continue For

            Dim mid As P2 = Centroid(f)
            If Not InsidePoly(mid, cell) Then Continue For

            Dim insidePointCount As Integer = 0
            For Each p As P2 In f
                If InsidePoly(p, cell) OrElse PointNearPolygonBoundary(p, cell, tol * 3.0) Then insidePointCount += 1
            Next

            If insidePointCount >= Math.Max(2, CInt(Math.Ceiling(f.Count * 0.6))) Then
                result.Add(EnsureCcw(f))
            End If
        Next

        Return RemoveDuplicateFaces(result, tol)
    End Function

    ''' <summary>
    ''' True only when both ends and the midpoint each lie within tol of some edge of the polygon,
    ''' not necessarily the same edge.
    ''' </summary>
    Private Function SegmentMostlyOnPolygonBoundary(s As Seg2, poly As List(Of P2), tol As Double) As Boolean
        Dim aOn As Boolean = PointNearPolygonBoundary(s.A, poly, tol)
        Dim bOn As Boolean = PointNearPolygonBoundary(s.B, poly, tol)
        If Not aOn OrElse Not bOn Then Return False

        Dim mid As New P2((s.A.X + s.B.X) / 2.0, (s.A.Y + s.B.Y) / 2.0)
        Return PointNearPolygonBoundary(mid, poly, tol)
    End Function

    ''' <summary>
    ''' Uses the true distance to the nearest point of each edge, the closing edge included, unlike
    ''' PointOnSeg's box and cross-product test.
    ''' </summary>
    Private Function PointNearPolygonBoundary(p As P2, poly As List(Of P2), tol As Double) As Boolean
        For i As Integer = 0 To poly.Count - 1
            Dim s As New Seg2(poly(i), poly((i + 1) Mod poly.Count))
            Dim c As P2 = ClosestPointOnSegment(p, s)
            If Dist(p, c) <= tol Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' The grid is the larger side of the cell's bounding box divided by 80, coarsened to /45 above
    ''' 1500 segments and to /30 above 4000, and never below 50·tol. Example: a 40-unit cell with
    ''' 200 segments and tol 0.001 gives 0.5. A degenerate box gives max(0.1, 100·tol).
    ''' </summary>
    Private Function EstimateLocalGrid(cell As List(Of P2), segs As List(Of Seg2), tol As Double) As Double
        Dim minX As Double = Double.MaxValue
        Dim minY As Double = Double.MaxValue
        Dim maxX As Double = Double.MinValue
        Dim maxY As Double = Double.MinValue

        For Each p As P2 In cell
            minX = Math.Min(minX, p.X)
            minY = Math.Min(minY, p.Y)
            maxX = Math.Max(maxX, p.X)
            maxY = Math.Max(maxY, p.Y)
        Next

        Dim d As Double = Math.Max(maxX - minX, maxY - minY)

        If d <= 0 Then Return Math.Max(0.1, tol * 100.0)

        Dim g As Double = d / 80.0

        If segs IsNot Nothing AndAlso segs.Count > 1500 Then g = Math.Max(g, d / 45.0)
        If segs IsNot Nothing AndAlso segs.Count > 4000 Then g = Math.Max(g, d / 30.0)

        Return Math.Max(g, tol * 50.0)
    End Function

#Region "Internal Island Hierarchy"

    ''' <summary>
    ''' Each cell's parent is the smallest strictly larger cell whose loop contains the child's
    ''' centroid, found by testing every other cell, so equal-area cells never nest. The roots are
    ''' the cells without a parent, returned largest first.
    ''' </summary>
    Private Function BuildIslandHierarchy(cells As List(Of List(Of P2))) As List(Of HatchCell)
        Dim allNodes As New List(Of HatchCell)

        For Each loopPts As List(Of P2) In cells
            If loopPts Is Nothing OrElse loopPts.Count < 3 Then Continue For

            Dim n As New HatchCell()
            n.BoundaryLoop = loopPts
            n.AreaValue = Math.Abs(Area(loopPts))
            n.CentroidValue = Centroid(loopPts)
            allNodes.Add(n)
        Next

        ' Children are visited in ascending area, so each Children list ends up ordered from small
        ' to large.
        For Each child As HatchCell In allNodes.OrderBy(Function(x) x.AreaValue)
            Dim bestParent As HatchCell = Nothing
            Dim bestArea As Double = Double.MaxValue

            For Each candidate As HatchCell In allNodes
                If ReferenceEquals(candidate, child) Then Continue For
                If candidate.AreaValue <= child.AreaValue Then Continue For

                If InsidePoly(child.CentroidValue, candidate.BoundaryLoop) AndAlso candidate.AreaValue < bestArea Then
                    bestArea = candidate.AreaValue
                    bestParent = candidate
                End If
            Next

            If Not bestParent Is Nothing Then
                child.Parent = bestParent
                bestParent.Children.Add(child)
            End If
        Next

        Dim roots As New List(Of HatchCell)

        For Each n As HatchCell In allNodes
            If n.Parent Is Nothing Then roots.Add(n)
        Next

        Return roots.OrderByDescending(Function(x) x.AreaValue).ToList()
    End Function

    ''' <summary>
    ''' Creates one solid hatch with a single boundary path. Inner loops are bridged into the outer
    ''' loop to form one keyhole-shaped loop rather than separate hole paths; without inner loops,
    ''' the outer loop is made counter-clockwise. The boundary polyline is used only inside the
    ''' hatch's path and is not added to the document here. Any exception is logged and Nothing is
    ''' returned, which the caller counts as a failure.
    ''' </summary>
    Private Function CreateHatchWithIslands(doc As DxfDocument, outerLoop As List(Of P2), innerLoops As List(Of List(Of P2)), hatchLayerName As String) As Hatch
        Try
            Dim h As New Hatch(HatchPattern.Solid, False)
            h.Layer = doc.Layers(hatchLayerName)
            h.Color = AciColor.FromTrueColor(HatchColor.ToArgb())

            Dim finalLoop As List(Of P2)

            If innerLoops IsNot Nothing AndAlso innerLoops.Count > 0 Then
                ' The tolerance is not passed in, so it is read from the form again through
                ' GetTextSafe.
                Dim tol As Double = ParseDouble(GetTextSafe(txtTolerance, "0.001"), 0.001)
                finalLoop = BuildBridgedLoopWithHoles(outerLoop, innerLoops, tol)
            Else
                finalLoop = NormalizeLoopOrientation(outerLoop, True)
            End If

            If finalLoop Is Nothing OrElse finalLoop.Count < 3 Then Return Nothing

            Dim outer As Polyline2D = PolyToPolyline2D(finalLoop)
            outer.Layer = doc.Layers(hatchLayerName)

            Dim objs As New List(Of EntityObject) From {outer}
            h.BoundaryPaths.Add(New HatchBoundaryPath(objs))

            Return h
        Catch ex As Exception
            Log("Create hatch with separated islands error: " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Orients the outer loop counter-clockwise and every hole clockwise, then bridges the holes
    ''' one at a time in order of centroid X, then Y. The previous loop is kept when a bridge fails.
    ''' A final CleanPoly with a very small tolerance removes consecutive duplicate points left by
    ''' the bridges.
    ''' </summary>
    Private Function BuildBridgedLoopWithHoles(outerLoop As List(Of P2), innerLoops As List(Of List(Of P2)), tol As Double) As List(Of P2)
        If outerLoop Is Nothing OrElse outerLoop.Count < 3 Then Return Nothing

        Dim current As List(Of P2) = NormalizeLoopOrientation(outerLoop, True)
        If innerLoops Is Nothing OrElse innerLoops.Count = 0 Then Return current

        Dim holes As New List(Of List(Of P2))

        For Each h As List(Of P2) In innerLoops
            If h Is Nothing OrElse h.Count < 3 Then Continue For
            holes.Add(NormalizeLoopOrientation(h, False))
        Next

        holes = holes.OrderBy(Function(h) Centroid(h).X).ThenBy(Function(h) Centroid(h).Y).ToList()

        For Each h As List(Of P2) In holes
            Dim bridged As List(Of P2) = BridgeOneHoleIntoLoop(current, h, tol)
            If bridged IsNot Nothing AndAlso bridged.Count >= 3 Then current = bridged
        Next

        Return CleanPoly(current, Math.Max(tol * 0.01, 0.000000001))
    End Function

    ''' <summary>
    ''' Joins one hole to the loop through a zero-width cut. The hole's rightmost vertex (lowest Y
    ''' among X ties within tol) casts a horizontal ray towards +X, and the closest crossing of a
    ''' non-horizontal loop edge is the bridge point; without one, the nearest loop point is used.
    ''' Example: square (0,0),(10,0),(10,10),(0,10) and hole vertex (6,5) hit edge 1 at (10,5). This
    ''' gives (0,0),(10,0),(10,5),(6,5), the hole around to (6,5), then (10,5),(10,10),(0,10).
    ''' </summary>
    Private Function BridgeOneHoleIntoLoop(outerLoop As List(Of P2), holeLoop As List(Of P2), tol As Double) As List(Of P2)
        If outerLoop Is Nothing OrElse outerLoop.Count < 3 Then Return outerLoop
        If holeLoop Is Nothing OrElse holeLoop.Count < 3 Then Return outerLoop

        Dim rightmostIndex As Integer = 0

        For i As Integer = 1 To holeLoop.Count - 1
            If holeLoop(i).X > holeLoop(rightmostIndex).X OrElse
               (Math.Abs(holeLoop(i).X - holeLoop(rightmostIndex).X) <= tol AndAlso holeLoop(i).Y < holeLoop(rightmostIndex).Y) Then
                rightmostIndex = i
            End If
        Next

        Dim hp As P2 = holeLoop(rightmostIndex)
        Dim bestEdge As Integer = -1
        Dim bestDistance As Double = Double.MaxValue
        Dim bestPoint As P2 = Nothing

        For i As Integer = 0 To outerLoop.Count - 1
            Dim a As P2 = outerLoop(i)
            Dim b As P2 = outerLoop((i + 1) Mod outerLoop.Count)

            If Math.Abs(a.Y - b.Y) <= 0.0000000001 Then Continue For

            Dim minY As Double = Math.Min(a.Y, b.Y)
            Dim maxY As Double = Math.Max(a.Y, b.Y)

            If hp.Y < minY - tol OrElse hp.Y > maxY + tol Then Continue For

            Dim t As Double = (hp.Y - a.Y) / (b.Y - a.Y)
            If t < -tol OrElse t > 1.0 + tol Then Continue For

            Dim ix As Double = a.X + (b.X - a.X) * t
            ' bestDistance holds the crossing's X coordinate, not a distance, so the crossing with
            ' the smallest X that is still right of the vertex wins.
            If ix > hp.X + tol Then
                If ix < bestDistance Then
                    bestDistance = ix
                    bestEdge = i
                    bestPoint = New P2(ix, hp.Y)
                End If
            End If
        Next

        ' Used when the ray meets no non-horizontal loop edge to the right of the hole vertex; the
        ' nearest point over all loop edges becomes the bridge point.
        If bestEdge < 0 OrElse bestPoint Is Nothing Then
            Dim fallbackDistance As Double = Double.MaxValue

            For i As Integer = 0 To outerLoop.Count - 1
                Dim s As New Seg2(outerLoop(i), outerLoop((i + 1) Mod outerLoop.Count))
                Dim cp As P2 = ClosestPointOnSegment(hp, s)
                Dim d As Double = Dist(hp, cp)

                If d < fallbackDistance Then
                    fallbackDistance = d
                    bestEdge = i
                    bestPoint = cp
                End If
            Next

            If bestEdge < 0 OrElse bestPoint Is Nothing Then Return outerLoop
        End If

        Dim result As New List(Of P2)

        For i As Integer = 0 To bestEdge
            result.Add(New P2(outerLoop(i).X, outerLoop(i).Y))
        Next

        If Dist(result(result.Count - 1), bestPoint) > tol Then
            result.Add(New P2(bestPoint.X, bestPoint.Y))
        End If

        If Dist(result(result.Count - 1), hp) > tol Then
            result.Add(New P2(hp.X, hp.Y))
        End If

        For i As Integer = 1 To holeLoop.Count
            Dim idx As Integer = (rightmostIndex + i) Mod holeLoop.Count
            result.Add(New P2(holeLoop(idx).X, holeLoop(idx).Y))
        Next

        If Dist(result(result.Count - 1), hp) > tol Then
            result.Add(New P2(hp.X, hp.Y))
        End If

        If Dist(result(result.Count - 1), bestPoint) > tol Then
            result.Add(New P2(bestPoint.X, bestPoint.Y))
        End If

        For i As Integer = bestEdge + 1 To outerLoop.Count - 1
            result.Add(New P2(outerLoop(i).X, outerLoop(i).Y))
        Next

        Return result
    End Function

    ''' <summary>
    ''' Works on a copy, unlike EnsureCcw, which reverses the caller's list in place. makeCcw True
    ''' gives positive area and False gives negative area. Loops of fewer than three points come
    ''' back copied but not oriented.
    ''' </summary>
    Private Function NormalizeLoopOrientation(loopPts As List(Of P2), makeCcw As Boolean) As List(Of P2)
        Dim res As New List(Of P2)

        If loopPts Is Nothing Then Return res

        For Each p As P2 In loopPts
            res.Add(New P2(p.X, p.Y))
        Next

        If res.Count < 3 Then Return res

        Dim a As Double = Area(res)

        If makeCcw Then
            If a < 0 Then res.Reverse()
        Else
            If a > 0 Then res.Reverse()
        End If

        Return res
    End Function

    ''' <summary>
    ''' A leaf cell gets one hatch. A cell with children is either split into leaves or, when no
    ''' leaves come back, hatched once with its direct children bridged in as holes. Each child is
    ''' then handled recursively, so nested cells get their own hatches inside their parent's hole.
    ''' hatchCount and failCount are ByRef totals across the recursion, and an exception while
    ''' handling this cell counts one failure and skips its children.
    ''' </summary>
    Private Sub AddCellHatchesRecursive(doc As DxfDocument, cell As HatchCell, hatchLayerName As String, minArea As Double, ByRef hatchCount As Integer, ByRef failCount As Integer)
        Try
            If cell.Children Is Nothing OrElse cell.Children.Count = 0 Then
                Dim h0 As Hatch = CreateHatchWithIslands(doc, cell.BoundaryLoop, New List(Of List(Of P2)), hatchLayerName)
                If Not h0 Is Nothing Then
                    doc.Entities.Add(h0)
                    hatchCount += 1
                Else
                    failCount += 1
                End If

                If GetCheckSafe(chkKeepBoundaryPolylines, True) Then
                    Dim b0 As Polyline2D = PolyToPolyline2D(cell.BoundaryLoop)
                    b0.Layer = doc.Layers(hatchLayerName)
                    doc.Entities.Add(b0)
                End If

                Return
            End If

            Dim splitLeaves As List(Of List(Of P2)) = SplitParentByChildren(cell.BoundaryLoop, cell.Children.Select(Function(x) x.BoundaryLoop).ToList())

            ' Only direct children become holes. Grandchildren lie inside a child's area and are
            ' handled when that child is processed.
            If splitLeaves Is Nothing OrElse splitLeaves.Count = 0 Then
                Dim holes As List(Of List(Of P2)) = cell.Children.Select(Function(x) x.BoundaryLoop).ToList()
                Dim h As Hatch = CreateHatchWithIslands(doc, cell.BoundaryLoop, holes, hatchLayerName)

                If Not h Is Nothing Then
                    doc.Entities.Add(h)
                    hatchCount += 1
                Else
                    failCount += 1
                End If

                If GetCheckSafe(chkKeepBoundaryPolylines, True) Then
                    Dim b1 As Polyline2D = PolyToPolyline2D(cell.BoundaryLoop)
                    b1.Layer = doc.Layers(hatchLayerName)
                    doc.Entities.Add(b1)
                End If
            Else
                ' Leaves below minArea or with fewer than three points are skipped and counted
                ' neither as hatches nor as failures.
                For Each leaf As List(Of P2) In splitLeaves
                    If leaf Is Nothing OrElse leaf.Count < 3 Then Continue For
                    If Math.Abs(Area(leaf)) < minArea Then Continue For

                    Dim h As Hatch = CreateHatchWithIslands(doc, leaf, New List(Of List(Of P2)), hatchLayerName)
                    If Not h Is Nothing Then
                        doc.Entities.Add(h)
                        hatchCount += 1
                    Else
                        failCount += 1
                    End If

                    If GetCheckSafe(chkKeepBoundaryPolylines, True) Then
                        Dim b As Polyline2D = PolyToPolyline2D(leaf)
                        b.Layer = doc.Layers(hatchLayerName)
                        doc.Entities.Add(b)
                    End If
                Next
            End If

            For Each child As HatchCell In cell.Children
                AddCellHatchesRecursive(doc, child, hatchLayerName, minArea, hatchCount, failCount)
            Next
        Catch ex As Exception
            failCount += 1
            Log("Island hierarchy hatch failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' With no children, the parent loop itself is the only leaf. Otherwise the pieces from
    ''' ForceSubdivideCell are kept when their centroid lies outside every child loop.
    ''' </summary>
    Private Function SplitParentByChildren(parentLoop As List(Of P2), childLoops As List(Of List(Of P2))) As List(Of List(Of P2))
        Dim leaves As New List(Of List(Of P2))

        If childLoops Is Nothing OrElse childLoops.Count = 0 Then
            leaves.Add(parentLoop)
            Return leaves
        End If

        Dim split As List(Of List(Of P2)) = ForceSubdivideCell(parentLoop)

        If Not split Is Nothing AndAlso split.Count > 0 Then
            For Each s As List(Of P2) In split
                Dim insideChild As Boolean = False

                For Each ch As List(Of P2) In childLoops
                    If InsidePoly(Centroid(s), ch) Then
                        insideChild = True
                        Exit For
                    End If
                Next

                If Not insideChild Then leaves.Add(s)
            Next
        End If

        Return leaves
    End Function

    Private Function ForceSubdivideCell(parentLoop As List(Of P2)) As List(Of List(Of P2))
        Return New List(Of List(Of P2))
    End Function

    Private Function CreateSolidHatch(doc As DxfDocument, boundary As EntityObject, hatchLayerName As String) As Hatch
        Try
            Dim h As New Hatch(HatchPattern.Solid, False)
            h.Layer = doc.Layers(hatchLayerName)
            h.Color = AciColor.FromTrueColor(HatchColor.ToArgb())

            Dim loopObjs As New List(Of EntityObject) From {boundary}
            h.BoundaryPaths.Add(New HatchBoundaryPath(loopObjs))

            Return h
        Catch
            Return Nothing
        End Try
    End Function

#End Region

#End Region

    ''' <summary>
    ''' Creates a closed polyline without repeating the first vertex, since IsClosed supplies the
    ''' closing edge. The caller sets the layer.
    ''' </summary>
    Private Function PolyToPolyline2D(poly As List(Of P2)) As Polyline2D
        Dim pl As New Polyline2D()
        pl.IsClosed = True

        For Each p As P2 In poly
            pl.Vertexes.Add(New Polyline2DVertex(p.X, p.Y))
        Next

        Return pl
    End Function

    Private Function ClonePolyline2D(pl As Polyline2D) As Polyline2D
        Dim np As New Polyline2D()
        np.IsClosed = pl.IsClosed

        For Each v As Polyline2DVertex In pl.Vertexes
            np.Vertexes.Add(New Polyline2DVertex(v.Position.X, v.Position.Y))
        Next

        Return np
    End Function

    ''' <summary>
    ''' Reads vertex positions only, so every edge becomes a straight line between consecutive
    ''' vertices.
    ''' </summary>
    Private Function Polyline2DToPoints(pl As Polyline2D) As List(Of P2)
        Dim pts As New List(Of P2)

        For Each v As Polyline2DVertex In pl.Vertexes
            pts.Add(New P2(v.Position.X, v.Position.Y))
        Next

        Return pts
    End Function

    ''' <summary>
    ''' Intersects the two infinite lines with the determinant formula. Nearly parallel lines (|den|
    ''' below 1e-10) return False, which leaves collinear overlaps to AddEndpointTouchSplitPoints.
    ''' ip is assigned whenever the lines are not parallel, even when the point falls outside a
    ''' segment and the result is False.
    ''' </summary>
    Private Function IntersectSegments(s1 As Seg2, s2 As Seg2, ByRef ip As P2, tol As Double) As Boolean
        Dim x1 As Double = s1.A.X
        Dim y1 As Double = s1.A.Y
        Dim x2 As Double = s1.B.X
        Dim y2 As Double = s1.B.Y
        Dim x3 As Double = s2.A.X
        Dim y3 As Double = s2.A.Y
        Dim x4 As Double = s2.B.X
        Dim y4 As Double = s2.B.Y

        Dim den As Double = (x1 - x2) * (y3 - y4) - (y1 - y2) * (x3 - x4)

        If Math.Abs(den) < 0.0000000001 Then Return False

        Dim px As Double = ((x1 * y2 - y1 * x2) * (x3 - x4) - (x1 - x2) * (x3 * y4 - y3 * x4)) / den
        Dim py As Double = ((x1 * y2 - y1 * x2) * (y3 - y4) - (y1 - y2) * (x3 * y4 - y3 * x4)) / den

        ip = New P2(px, py)
        Return PointOnSeg(ip, s1, tol) AndAlso PointOnSeg(ip, s2, tol)
    End Function

    ''' <summary>
    ''' First applies a bounding-box test widened by tol, then compares the cross product with
    ''' tol·max(1, length). The cross product equals perpendicular distance times length, so
    ''' segments at least 1 long allow a distance of tol, while shorter ones allow tol/length. A
    ''' 0.5-long segment therefore accepts points 2·tol off its line.
    ''' </summary>
    Private Function PointOnSeg(p As P2, s As Seg2, tol As Double) As Boolean
        If p.X < Math.Min(s.A.X, s.B.X) - tol OrElse p.X > Math.Max(s.A.X, s.B.X) + tol Then Return False
        If p.Y < Math.Min(s.A.Y, s.B.Y) - tol OrElse p.Y > Math.Max(s.A.Y, s.B.Y) + tol Then Return False

        Return Math.Abs((p.X - s.A.X) * (s.B.Y - s.A.Y) - (p.Y - s.A.Y) * (s.B.X - s.A.X)) <= tol * Math.Max(1.0, Dist(s.A, s.B))
    End Function

    ''' <summary>
    ''' Projects p onto the segment's line and clamps the parameter to [0, 1]. Example: p (3,4) on
    ''' (0,0)-(10,0) gives (3,0), and p (-2,1) gives (0,0). Segments shorter than about 1e-5 return
    ''' A.
    ''' </summary>
    Private Function ClosestPointOnSegment(p As P2, s As Seg2) As P2
        Dim sx As Double = s.B.X - s.A.X
        Dim sy As Double = s.B.Y - s.A.Y
        Dim len2 As Double = sx * sx + sy * sy

        If len2 <= 0.0000000001 Then Return s.A

        Dim t As Double = ((p.X - s.A.X) * sx + (p.Y - s.A.Y) * sy) / len2
        t = Math.Max(0.0, Math.Min(1.0, t))

        Return New P2(s.A.X + t * sx, s.A.Y + t * sy)
    End Function

    ''' <summary>
    ''' Unclamped projection parameter, 0 at A and 1 at B, used as a sort key for split points.
    ''' </summary>
    Private Function ParamOnSeg(s As Seg2, p As P2) As Double
        Dim sx As Double = s.B.X - s.A.X
        Dim sy As Double = s.B.Y - s.A.Y
        Dim len2 As Double = sx * sx + sy * sy
        If len2 <= 0 Then Return 0
        Return ((p.X - s.A.X) * sx + (p.Y - s.A.Y) * sy) / len2
    End Function

    ''' <summary>
    ''' Keeps the first of any points within tol of each other, comparing each new point with all
    ''' kept ones.
    ''' </summary>
    Private Function UniquePoints(pts As List(Of P2), tol As Double) As List(Of P2)
        Dim res As New List(Of P2)

        For Each p As P2 In pts
            If Not res.Any(Function(q) Dist(p, q) <= tol) Then res.Add(p)
        Next

        Return res
    End Function

    ''' <summary>
    ''' Drops segments no longer than tol, then keys the rest by their snapped endpoints in ordinal
    ''' order. A segment and its reverse share a key, and only the first one seen is kept. Segments
    ''' whose endpoints snap to the same PKey values count as the same segment even when their exact
    ''' coordinates differ.
    ''' </summary>
    Private Function RemoveTinyAndDuplicateSegments(segs As List(Of Seg2), tol As Double) As List(Of Seg2)
        Dim map As New Dictionary(Of String, Seg2)()

        For Each s As Seg2 In segs
            If Dist(s.A, s.B) <= tol Then Continue For

            Dim a As String = PKey(s.A, tol)
            Dim b As String = PKey(s.B, tol)
            Dim key As String = If(String.Compare(a, b, StringComparison.Ordinal) <= 0, a & "|" & b, b & "|" & a)

            If Not map.ContainsKey(key) Then map(key) = s
        Next

        Return map.Values.ToList()
    End Function

    ''' <summary>
    ''' The signature is the sorted list of snapped vertex keys. The same polygon starting at
    ''' another vertex or running the other way counts as a duplicate, and the first one seen is
    ''' kept.
    ''' </summary>
    Private Function RemoveDuplicateFaces(faces As List(Of List(Of P2)), tol As Double) As List(Of List(Of P2))
        Dim map As New Dictionary(Of String, List(Of P2))()

        For Each f As List(Of P2) In faces
            Dim sig As List(Of String) = f.Select(Function(p) PKey(p, tol)).OrderBy(Function(x) x).ToList()
            Dim key As String = String.Join(";", sig)
            If Not map.ContainsKey(key) Then map(key) = f
        Next

        Return map.Values.ToList()
    End Function

    ''' <summary>
    ''' Node ids are assigned densely in first-seen order. The first point mapped to a key supplies
    ''' that node's coordinates for all later uses.
    ''' </summary>
    Private Function NodeId(p As P2, tol As Double, nodeMap As Dictionary(Of String, Integer), pts As List(Of P2)) As Integer
        Dim k As String = PKey(p, tol)

        If nodeMap.ContainsKey(k) Then Return nodeMap(k)

        Dim id As Integer = pts.Count
        pts.Add(p)
        nodeMap(k) = id
        Return id
    End Function

    ''' <summary>
    ''' Rounds each coordinate divided by tol to the nearest Long, so points snap to multiples of
    ''' tol. Example: tol 0.001 maps x 1.0004 to 1000 and x 1.0006 to 1001, so points only 0.0002
    ''' apart can get different keys. A non-positive tol is treated as 0.001.
    ''' </summary>
    Private Function PKey(p As P2, tol As Double) As String
        If tol <= 0 Then tol = 0.001
        Return CLng(p.X / tol).ToString() & "_" & CLng(p.Y / tol).ToString()
    End Function

    ''' <summary>
    ''' Directed key, so "3&gt;7" and "7&gt;3" are different edges.
    ''' </summary>
    Private Function DKey(a As Integer, b As Integer) As String
        Return a.ToString() & ">" & b.ToString()
    End Function

    Private Function Dist(a As P2, b As P2) As Double
        Dim dx As Double = a.X - b.X
        Dim dy As Double = a.Y - b.Y
        Return Math.Sqrt(dx * dx + dy * dy)
    End Function

    ''' <summary>
    ''' Shoelace formula; the result is positive for counter-clockwise loops. Example:
    ''' (0,0),(2,0),(2,1),(0,1) gives 2, and the reversed order gives -2.
    ''' </summary>
    Private Function Area(poly As List(Of P2)) As Double
        Dim a As Double = 0

        For i As Integer = 0 To poly.Count - 1
            Dim j As Integer = (i + 1) Mod poly.Count
            a += poly(i).X * poly(j).Y - poly(j).X * poly(i).Y
        Next

        Return a / 2
    End Function

    ''' <summary>
    ''' Average of the vertices, not the area centroid, so vertices crowded on one side pull it that
    ''' way. An empty list returns (0, 0) because the divisor is at least 1.
    ''' </summary>
    Private Function Centroid(poly As List(Of P2)) As P2
        Dim x As Double = 0
        Dim y As Double = 0

        For Each p As P2 In poly
            x += p.X
            y += p.Y
        Next

        Return New P2(x / Math.Max(1, poly.Count), y / Math.Max(1, poly.Count))
    End Function

    ''' <summary>
    ''' Reverses the given list in place when its area is negative and returns the same list, so
    ''' callers sharing that list see the change.
    ''' </summary>
    Private Function EnsureCcw(poly As List(Of P2)) As List(Of P2)
        If Area(poly) < 0 Then poly.Reverse()
        Return poly
    End Function

    Private Function InsideAny(p As P2, polys As List(Of List(Of P2))) As Boolean
        For Each poly As List(Of P2) In polys
            If InsidePoly(p, poly) Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' Even-odd crossing test: it toggles for each edge that straddles p's Y and crosses the
    ''' horizontal line to the right of p. It works for either orientation, and the 1e-10 added to
    ''' the denominator matters only for near-horizontal edges. Points lying exactly on an edge may
    ''' come out either way.
    ''' </summary>
    Private Function InsidePoly(p As P2, poly As List(Of P2)) As Boolean
        Dim inside As Boolean = False
        Dim j As Integer = poly.Count - 1

        For i As Integer = 0 To poly.Count - 1
            Dim a As P2 = poly(i)
            Dim b As P2 = poly(j)

            If ((a.Y > p.Y) <> (b.Y > p.Y)) Then
                Dim xi As Double = (b.X - a.X) * (p.Y - a.Y) / (b.Y - a.Y + 0.0000000001) + a.X
                If p.X < xi Then inside = Not inside
            End If

            j = i
        Next

        Return inside
    End Function

    Private Function EstimateSafeGridSize(segs As List(Of Seg2), requestedGrid As Double) As Double
        ' If the drawing has many long construction lines, crossing lines
        ' and scattered dividers, too small a spatial grid can explode
        ' into hundreds of thousands of internal bucket cells.
        ' This function does NOT block processing. It only proposes a safer
        ' grid size; the final decision is shown to the user in a popup.

        If segs Is Nothing OrElse segs.Count = 0 Then
            Return requestedGrid
        End If

        Dim minX As Double = Double.MaxValue
        Dim minY As Double = Double.MaxValue
        Dim maxX As Double = Double.MinValue
        Dim maxY As Double = Double.MinValue

        For Each s As Seg2 In segs
            minX = Math.Min(minX, Math.Min(s.A.X, s.B.X))
            minY = Math.Min(minY, Math.Min(s.A.Y, s.B.Y))
            maxX = Math.Max(maxX, Math.Max(s.A.X, s.B.X))
            maxY = Math.Max(maxY, Math.Max(s.A.Y, s.B.Y))
        Next

        Dim diag As Double = Math.Max(maxX - minX, maxY - minY)

        If diag <= 0 Then
            Return requestedGrid
        End If

        ' Example: 20000 segments over a 3000-unit extent with a requested grid of 2 give max(2,
        ' 3000/500 = 6, 3000/300 = 10) = 10. The 40000 step does not apply, so ProcessDxf offers
        ' 10.
        Dim stableGrid As Double = requestedGrid

        ' These thresholds are wider again, because normal heavy plans
        ' often contain hundreds of long dividers and scattered construction lines.
        ' The popup asks before any automatic parameter change happens.
        If segs.Count > 5000 Then
            stableGrid = Math.Max(stableGrid, diag / 500.0)
        End If

        If segs.Count > 15000 Then
            stableGrid = Math.Max(stableGrid, diag / 300.0)
        End If

        If segs.Count > 40000 Then
            stableGrid = Math.Max(stableGrid, diag / 180.0)
        End If

        Return Math.Max(stableGrid, 0.001)
    End Function

    ''' <summary>
    ''' Returns the bounding rectangle of all lines, polyline vertices and circle extents as a
    ''' single counter-clockwise polygon, or an empty list when there are none. Arcs, ellipses and
    ''' splines are not included. Each collection is read in its own Try, so one failing type does
    ''' not hide the others.
    ''' </summary>
    Private Function BuildFallbackCalibrationBoundary(doc As DxfDocument) As List(Of List(Of P2))
        Dim result As New List(Of List(Of P2))
        Dim pts As New List(Of P2)

        Try
            For Each ln As Line In New List(Of Line)(doc.Entities.Lines)
                pts.Add(New P2(ln.StartPoint.X, ln.StartPoint.Y))
                pts.Add(New P2(ln.EndPoint.X, ln.EndPoint.Y))
            Next
        Catch
        End Try

        Try
            For Each pl As Polyline2D In New List(Of Polyline2D)(doc.Entities.Polylines2D)
                For Each v As Polyline2DVertex In pl.Vertexes
                    pts.Add(New P2(v.Position.X, v.Position.Y))
                Next
            Next
        Catch
        End Try

        Try
            For Each c As Circle In New List(Of Circle)(doc.Entities.Circles)
                pts.Add(New P2(c.Center.X - c.Radius, c.Center.Y - c.Radius))
                pts.Add(New P2(c.Center.X + c.Radius, c.Center.Y + c.Radius))
            Next
        Catch
        End Try

        If pts.Count = 0 Then Return result

        Dim minX As Double = pts.Min(Function(p) p.X)
        Dim minY As Double = pts.Min(Function(p) p.Y)
        Dim maxX As Double = pts.Max(Function(p) p.X)
        Dim maxY As Double = pts.Max(Function(p) p.Y)

        Dim rect As New List(Of P2) From {
            New P2(minX, minY),
            New P2(maxX, minY),
            New P2(maxX, maxY),
            New P2(minX, maxY)
        }

        result.Add(rect)
        Return result
    End Function

    ''' <summary>
    ''' Sums the counts of lines, polylines, circles and arcs directly, and of ellipses and splines
    ''' through reflection. A type that throws adds 0.
    ''' </summary>
    Private Function EstimateEntityCount(doc As DxfDocument) As Integer
        Dim count As Integer = 0

        Try
            count += doc.Entities.Lines.Count()
        Catch
        End Try

        Try
            count += doc.Entities.Polylines2D.Count()
        Catch
        End Try

        Try
            count += doc.Entities.Circles.Count()
        Catch
        End Try

        Try
            count += doc.Entities.Arcs.Count()
        Catch
        End Try

        Try
            Dim ellipsesProp = doc.Entities.GetType().GetProperty("Ellipses")
            Dim ellipsesObj = TryCast(If(ellipsesProp Is Nothing, Nothing, ellipsesProp.GetValue(doc.Entities, Nothing)), System.Collections.IEnumerable)

            If ellipsesObj IsNot Nothing Then
                For Each item In ellipsesObj
                    count += 1
                Next
            End If
        Catch
        End Try

        Try
            Dim splinesProp = doc.Entities.GetType().GetProperty("Splines")
            Dim splinesObj = TryCast(If(splinesProp Is Nothing, Nothing, splinesProp.GetValue(doc.Entities, Nothing)), System.Collections.IEnumerable)

            If splinesObj IsNot Nothing Then
                For Each item In splinesObj
                    count += 1
                Next
            End If
        Catch
        End Try

        Return count
    End Function

    ''' <summary>
    ''' Max is applied last, so a lower bound above the upper bound wins: Clamp(5, 10, 2) returns
    ''' 10. In AutoCalibrateClick this happens when tol·50 exceeds diag/25.
    ''' </summary>
    Private Function Clamp(value As Double, minValue As Double, maxValue As Double) As Double
        Return Math.Max(minValue, Math.Min(maxValue, value))
    End Function

    ''' <summary>
    ''' Uses invariant culture with up to eight decimals and no trailing zeros, so the boxes always
    ''' show a dot: 0.000142857 becomes "0.00014286".
    ''' </summary>
    Private Function FormatD(value As Double) As String
        Return value.ToString("0.########", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Returns 1 to keep the current grid, 2 to adopt the suggestion, 3 to stop for manual editing
    ''' and 4 to cancel.
    ''' </summary>
    Private Function ShowSafeGridDecisionDialog(currentGrid As Double,
                                                recommendedGrid As Double,
                                                tol As Double,
                                                minArea As Double,
                                                curveSegs As Integer,
                                                reach As Double) As Integer
        ' Thread-safe dialog.
        ' The processing thread NEVER touches the textboxes
        ' directly. It asks the user through this modal decision dialog, then
        ' the result can be applied back to the UI by UpdateCalibrationTextBoxes().
        If Me.InvokeRequired Then
            Return CInt(Me.Invoke(New Func(Of Integer)(Function() ShowSafeGridDecisionDialog(currentGrid, recommendedGrid, tol, minArea, curveSegs, reach))))
        End If

        ' Starts at 0, so closing the window without pressing a button can be recognised and
        ' turned into 4 at the end.
        Dim resultValue As Integer = 0
        Dim dlg As New Form()
        dlg.Text = "HATCHI LT - Performance / Stability Decision"
        dlg.Width = 660
        dlg.Height = 420
        dlg.StartPosition = FormStartPosition.CenterParent
        dlg.FormBorderStyle = FormBorderStyle.FixedDialog
        dlg.MaximizeBox = False
        dlg.MinimizeBox = False
        dlg.BackColor = Color.FromArgb(232, 240, 242)

        Dim title As New Label With {
            .Text = "The selected sensitivity settings may be too heavy for this DXF.",
            .Left = 18,
            .Top = 18,
            .Width = 610,
            .Height = 30,
            .Font = UiFontBold,
            .ForeColor = Color.FromArgb(20, 70, 105)
        }
        dlg.Controls.Add(title)

        Dim info As New TextBox With {
            .Left = 18,
            .Top = 58,
            .Width = 605,
            .Height = 190,
            .Multiline = True,
            .ReadOnly = True,
            .ScrollBars = ScrollBars.Vertical,
            .Font = UiFont,
            .BackColor = Color.White,
            .Text = "HATCHI detected that the current spatial grid may create too many internal buckets." & Environment.NewLine & Environment.NewLine &
                    "Current parameters:" & Environment.NewLine &
                    "Spatial grid size: " & FormatD(currentGrid) & Environment.NewLine &
                    "Recommended safe grid size: " & FormatD(recommendedGrid) & Environment.NewLine &
                    "Tolerance: " & FormatD(tol) & Environment.NewLine &
                    "Minimum area: " & FormatD(minArea) & Environment.NewLine &
                    "Curve segments: " & curveSegs.ToString() & Environment.NewLine &
                    "Splitter reach: " & FormatD(reach) & Environment.NewLine & Environment.NewLine &
                    "Choose how to continue. No parameter will be changed automatically without your selection."
        }
        dlg.Controls.Add(info)

        Dim btnRunOriginal As Button = MakeDialogButton("Run original", 18, 275, 135)
        AddHandler btnRunOriginal.Click, Sub()
                                            resultValue = 1
                                            dlg.Close()
                                        End Sub
        dlg.Controls.Add(btnRunOriginal)

        Dim btnAutoCalibrate As Button = MakeDialogButton("Auto calibrate", 163, 275, 135)
        AddHandler btnAutoCalibrate.Click, Sub()
                                              resultValue = 2
                                              dlg.Close()
                                          End Sub
        dlg.Controls.Add(btnAutoCalibrate)

        Dim btnManualCorrect As Button = MakeDialogButton("Manual correction", 308, 275, 155)
        AddHandler btnManualCorrect.Click, Sub()
                                               resultValue = 3
                                               dlg.Close()
                                           End Sub
        dlg.Controls.Add(btnManualCorrect)

        Dim btnCancel As Button = MakeDialogButton("Cancel", 475, 275, 148)
        AddHandler btnCancel.Click, Sub()
                                        resultValue = 4
                                        dlg.Close()
                                    End Sub
        dlg.Controls.Add(btnCancel)

        Dim note As New Label With {
            .Left = 18,
            .Top = 330,
            .Width = 605,
            .Height = 42,
            .Font = UiFont,
            .Text = "Auto calibrate changes only the spatial grid to the recommended safe value. Manual correction stops processing so you can edit the fields yourself."
        }
        dlg.Controls.Add(note)

        dlg.ShowDialog(Me)

        If resultValue = 0 Then resultValue = 4
        Return resultValue
    End Function

    Private Function MakeDialogButton(text As String, x As Integer, y As Integer, w As Integer) As Button
        Dim btn As New Button() With {
            .Text = text,
            .Left = x,
            .Top = y,
            .Width = w,
            .Height = 38,
            .Font = UiFontBold,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.FromArgb(238, 242, 244),
            .ForeColor = Color.FromArgb(15, 55, 85)
        }
        btn.FlatAppearance.BorderColor = Color.FromArgb(90, 125, 145)
        Return btn
    End Function

    ''' <summary>
    ''' Invoke blocks the worker until the message box is dismissed, so the run returns only after
    ''' the user has acknowledged it.
    ''' </summary>
    Private Sub ShowManualCorrectionInfo()
        If Me.InvokeRequired Then
            Me.Invoke(New Action(AddressOf ShowManualCorrectionInfo))
            Return
        End If

        MessageBox.Show("Processing has been stopped." & Environment.NewLine &
                        "Please adjust the calibration fields manually, then press RUN PROCESS again.",
                        "Manual parameter correction",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Invoke is synchronous, so the boxes hold the new values before the worker continues.
    ''' </summary>
    Private Sub UpdateCalibrationTextBoxes(tol As Double, minArea As Double, curveSegs As Integer, gridSize As Double, reach As Double)
        If Me.InvokeRequired Then
            Me.Invoke(New Action(Of Double, Double, Integer, Double, Double)(AddressOf UpdateCalibrationTextBoxes), tol, minArea, curveSegs, gridSize, reach)
            Return
        End If

        txtTolerance.Text = FormatD(tol)
        txtMinimumArea.Text = FormatD(minArea)
        txtCurveSegments.Text = curveSegs.ToString()
        txtSpatialGrid.Text = FormatD(gridSize)
        If txtSplitterReach IsNot Nothing Then txtSplitterReach.Text = FormatD(reach)
    End Sub

    ''' <summary>
    ''' On the worker, Invoke runs the read on the UI thread and waits for the result. A box that is
    ''' empty or all whitespace gives the fallback; otherwise the trimmed text is returned.
    ''' </summary>
    Private Function GetTextSafe(tb As TextBox, fallback As String) As String
        If tb.InvokeRequired Then
            Return CStr(tb.Invoke(New Func(Of String)(Function() If(tb.Text.Trim() = "", fallback, tb.Text.Trim()))))
        End If

        Return If(tb.Text.Trim() = "", fallback, tb.Text.Trim())
    End Function

    ''' <summary>
    ''' A checkbox that was never created gives the fallback, which is True at every call site here.
    ''' Otherwise the value is read on the UI thread.
    ''' </summary>
    Private Function GetCheckSafe(cb As CheckBox, fallback As Boolean) As Boolean
        If cb Is Nothing Then Return fallback

        If cb.InvokeRequired Then
            Return CBool(cb.Invoke(New Func(Of Boolean)(Function() cb.Checked)))
        End If

        Return cb.Checked
    End Function

    ''' <summary>
    ''' Clamps to 0..100 before marshalling, so the queued call never sets a value outside the bar's
    ''' range. BeginInvoke does not wait.
    ''' </summary>
    Private Sub SetProgress(v As Integer)
        v = Math.Max(0, Math.Min(100, v))

        If progress.InvokeRequired Then
            progress.BeginInvoke(New Action(Of Integer)(AddressOf SetProgress), v)
            Return
        End If

        progress.Value = v
    End Sub

    ''' <summary>
    ''' From the worker, the append is queued with BeginInvoke and the worker continues without
    ''' waiting. Calls made before txtLog exists are ignored.
    ''' </summary>
    Private Sub Log(text As String)
        If txtLog Is Nothing Then Return

        If txtLog.InvokeRequired Then
            txtLog.BeginInvoke(New Action(Of String)(AddressOf Log), text)
            Return
        End If

        txtLog.AppendText(text & Environment.NewLine)
    End Sub

    Private Sub EnsureLayer(doc As DxfDocument, layerName As String)
        If Not doc.Layers.Contains(layerName) Then doc.Layers.Add(New Layer(layerName))
    End Sub

    ''' <summary>
    ''' Ordinal and case-insensitive, so "boundary" matches a layer named "BOUNDARY".
    ''' </summary>
    Private Function IsLayer(a As String, b As String) As Boolean
        Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Replaces commas with dots and parses with invariant culture, so "0,5" and "0.5" both give
    ''' 0.5. A string that still fails, such as "1,000.5" turned into "1.000.5", returns the
    ''' fallback.
    ''' </summary>
    Private Function ParseDouble(text As String, fallback As Double) As Double
        Dim v As Double
        If Double.TryParse(text.Replace(",", "."), NumberStyles.Any, CultureInfo.InvariantCulture, v) Then Return v
        Return fallback
    End Function

    ''' <summary>
    ''' Uses the current culture; anything that is not a plain integer, such as "24.0", returns the
    ''' fallback.
    ''' </summary>
    Private Function ParseInteger(text As String, fallback As Integer) As Integer
        Dim v As Integer
        If Integer.TryParse(text.Trim(), v) Then Return v
        Return fallback
    End Function

End Class
