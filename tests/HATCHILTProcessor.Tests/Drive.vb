''' <summary>
''' Test helpers: reach Form1's private members by reflection (behind the licence check, as the
''' issues ask), write DXF drawings and read the hatches back from a written file.
''' </summary>
Friend Module Drive
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

    ''' <summary>
    ''' A new form with "Offer to open exported DXF" off, so no question waits after a run.
    ''' </summary>
    Function NewForm() As Form1
        Dim f As New Form1()
        Check(f, "chkOpenAfterExport").Checked = False
        Return f
    End Function

    Function Field(f As Form1, name As String) As Object
        Return GetType(Form1).GetField(name, Flags).GetValue(f)
    End Function

    Sub SetField(f As Form1, name As String, value As Object)
        GetType(Form1).GetField(name, Flags).SetValue(f, value)
    End Sub

    Function Box(f As Form1, name As String) As TextBox
        Return DirectCast(Field(f, name), TextBox)
    End Function

    Function Check(f As Form1, name As String) As CheckBox
        Return DirectCast(Field(f, name), CheckBox)
    End Function

    Function LogText(f As Form1) As String
        Return Box(f, "txtLog").Text
    End Function

    Function Run(f As Form1, name As String, ParamArray args() As Object) As Object
        Try
            Return GetType(Form1).GetMethod(name, Flags).Invoke(f, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    Sub Click(f As Form1, handler As String)
        Run(f, handler, Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Runs ProcessDxf on the drawing and returns the path it writes to.
    ''' </summary>
    Function Process(f As Form1, input As String) As String
        Run(f, "ProcessDxf", input)
        Return Path.Combine(Path.GetDirectoryName(input), Path.GetFileNameWithoutExtension(input) & "_HATCHED.dxf")
    End Function

    ' ---- Form1's private geometry types ----

    Function PrivateType(name As String) As Type
        Return GetType(Form1).GetNestedType(name, BindingFlags.NonPublic)
    End Function

    ''' <summary>
    ''' An empty List(Of Seg2).
    ''' </summary>
    Function SegList() As System.Collections.IList
        Return DirectCast(Activator.CreateInstance(GetType(List(Of )).MakeGenericType(PrivateType("Seg2"))), System.Collections.IList)
    End Function

    Function Seg(x1 As Double, y1 As Double, x2 As Double, y2 As Double) As Object
        Dim p2 As Type = PrivateType("P2")
        Return Activator.CreateInstance(PrivateType("Seg2"), Activator.CreateInstance(p2, x1, y1), Activator.CreateInstance(p2, x2, y2))
    End Function

    ' ---- DXF drawings ----

    Function Pairs(ParamArray items() As Object) As String
        Return String.Join("", items.Select(Function(x) Convert.ToString(x, Globalization.CultureInfo.InvariantCulture) & vbLf))
    End Function

    ''' <summary>
    ''' Writes an ENTITIES-only DXF into a new temporary folder and returns its path.
    ''' </summary>
    Function Drawing(ParamArray entities() As String) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "hatchi-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim file As String = Path.Combine(folder, "drawing.dxf")
        IO.File.WriteAllText(file, Pairs(0, "SECTION", 2, "ENTITIES") & String.Join("", entities) & Pairs(0, "ENDSEC", 0, "EOF"))
        Return file
    End Function

    Function Ln(layer As String, x1 As Double, y1 As Double, x2 As Double, y2 As Double) As String
        Return Pairs(0, "LINE", 8, layer, 10, x1, 20, y1, 11, x2, 21, y2)
    End Function

    Function Poly(layer As String, closed As Boolean, ParamArray xy() As Double) As String
        Dim s As String = Pairs(0, "LWPOLYLINE", 8, layer, 90, xy.Length \ 2, 70, If(closed, 1, 0))
        For i As Integer = 0 To xy.Length - 2 Step 2
            s &= Pairs(10, xy(i), 20, xy(i + 1))
        Next
        Return s
    End Function

    Function Circ(layer As String, cx As Double, cy As Double, r As Double) As String
        Return Pairs(0, "CIRCLE", 8, layer, 10, cx, 20, cy, 40, r)
    End Function

    ''' <summary>
    ''' The closed 10 x 10 square (0,0),(10,0),(10,10),(0,10) on layer BOUNDARY.
    ''' </summary>
    Function Square() As String
        Return Poly("BOUNDARY", True, 0, 0, 10, 0, 10, 10, 0, 10)
    End Function

    ' ---- reading a written file ----

    Class HatchRecord
        Public Layer As String
        Public Rgb As Integer = -1
        Public Xy As New List(Of Double)

        ''' <summary>
        ''' Shoelace area of the boundary; a keyhole bridge adds nothing, so a hole is subtracted.
        ''' </summary>
        Function Area() As Double
            Dim a As Double = 0
            Dim n As Integer = Xy.Count \ 2
            For i As Integer = 0 To n - 1
                Dim j As Integer = (i + 1) Mod n
                a += Xy(2 * i) * Xy(2 * j + 1) - Xy(2 * j) * Xy(2 * i + 1)
            Next
            Return Math.Abs(a / 2)
        End Function
    End Class

    ''' <summary>
    ''' Every HATCH of a written DXF with its layer, true colour and boundary path vertices.
    ''' </summary>
    Function Hatches(file As String) As List(Of HatchRecord)
        Dim lines As String() = IO.File.ReadAllLines(file)
        Dim result As New List(Of HatchRecord)
        Dim current As HatchRecord = Nothing
        Dim inPath As Boolean = False

        For i As Integer = 0 To lines.Length - 2 Step 2
            Dim code As Integer = CInt(lines(i))
            Dim value As String = lines(i + 1)
            If code = 0 Then
                current = If(value = "HATCH", New HatchRecord(), Nothing)
                inPath = False
                If current IsNot Nothing Then result.Add(current)
            End If
            If current Is Nothing Then Continue For
            If code = 8 Then current.Layer = value
            If code = 420 Then current.Rgb = CInt(value)
            If code = 93 Then inPath = True
            If inPath AndAlso (code = 10 OrElse code = 20) Then current.Xy.Add(Double.Parse(value, Globalization.CultureInfo.InvariantCulture))
        Next

        Return result
    End Function
End Module
