''' <summary>
''' Runs the built program as a user does, on streams of each record type.
''' </summary>
Public Class ConvertTests
    ''' <summary>
    ''' Lay maps each group code of one LAYER object to its values, so Lay(2).First is the layer's
    ''' name; Single fails the test when no layer or more than one layer has that name.
    ''' </summary>
    Private Shared Function Layer(ByVal Layers As List(Of ILookup(Of Integer, String)), ByVal Name As String) As ILookup(Of Integer, String)
        Return Layers.Single(Function(Lay) Lay(2).First = Name)
    End Function

    ''' <summary>
    ''' A text record, with three bytes that the reader skips before the text.
    ''' </summary>
    Private Shared Sub AddText(ByVal Drw As Drawing, ByVal Prefix As String, ByVal Text As String, ByVal Rotation As Double, ByVal Color As Integer)
        ' The values after 3S reach the MTEXT as position 1,2,0 (codes 10,20,30), width 8 (41),
        ' height 0.5 (40) and attachment 5 (71), as TextsBecomeMTextsOnTextLayers checks; Prefix
        ' is joined in front of Text.
        Drw.Add(3S, 1.0, 2.0, 0.0, 8.0, 0.5, 5S, Rotation, Prefix, 3S, CByte(7), CByte(7), CByte(7), Text, "Arial", Color, "T", 0S, "")
    End Sub

    <Fact>
    Public Sub NoArgumentsEndsAndWritesNothing()
        Dim Drw As New Drawing(False, False, False)
        ' Run gives 0, and the folder still holds only the program and the stream, so nothing is
        ' written and the stream is not deleted as it is after a conversion.
        Assert.Equal(0, Drw.Run())
        Assert.Equal({"Excel2DWG.exe", "stream.bin"}, Directory.GetFiles(Drw.Folder).Select(Function(Fil) Path.GetFileName(Fil)).OrderBy(Function(Nam) Nam))
    End Sub

    <Fact>
    Public Sub ResolverLoadsEachLibraryOnce()
        Dim AppTyp As Type = GetType(Excel2DWG.DwgCreate).Assembly.GetType("Excel2DWG.My.MyApplication")
        Dim Resolve As Reflection.MethodInfo = AppTyp.GetMethod("ResolveAssemblies", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim App As Object = Activator.CreateInstance(AppTyp)
        ' ResolveAssemblies is private to the application class, so it is found and called through
        ' reflection with the short name first.
        Dim First As Object = Resolve.Invoke(App, {Nothing, New ResolveEventArgs("WW.Cad")})
        Assert.Equal("WW.Cad", CType(First, Reflection.Assembly).GetName.Name)
        ' A full display name with a version must give back the very same Assembly instance, which
        ' is how one load per library is checked.
        Assert.Same(First, Resolve.Invoke(App, {Nothing, New ResolveEventArgs("WW.Cad, Version=1.0.0.0")}))
    End Sub

    <Fact>
    Public Sub UnwritableFileWaitsAtTheErrorBox()
        Dim Drw As New Drawing(False, False, False)
        Drw.Add(1S, 0.0, 0.0, 0.0, 1.0, 1.0, 0.0, 0, "L", "", 0.0F)
        ' The output path points into a folder that does not exist.
        Using Prc As Process = Drw.Start("/2000", Drw.StreamFile, Path.Combine("nofolder", "out.dxf"))
            ' The modal message box holds the program until it is clicked.
            Assert.False(Prc.WaitForExit(10000))
            ' Still running after ten seconds, so it is killed here, or the test would leave it
            ' behind.
            Prc.Kill()
        End Using
    End Sub

    <Fact>
    Public Sub Version2000WritesLinesPolylineCircleAndSolidOnColourLayers()
        Dim Drw As New Drawing(True, True, True)
        ' Colour 0 with line type DASHED; the next line has colour &HFF and no line type, so its
        ' LINE gets no group 6.
        Drw.Add(1S, 0.0, 0.0, 0.0, 10.0, 5.0, 0.0, 0, "L", "DASHED", 0.5F)
        Drw.Add(1S, 0.0, 5.0, 0.0, 10.0, 0.0, 0.0, &HFF, "L", "", 0.5F)
        ' Polyline of 3 vertices (1,1), (4,1), (4,3), width 0.25, closed (1S gives group 70 = 1).
        Drw.Add(2S, 3S, 1.0, 1.0, 4.0, 1.0, 4.0, 3.0, 0.25F, 1S, &HFF00, "L", "")
        Drw.Add(6S, 20.0, 20.0, 0.0, 2.5F, &HFF0000, "L", "", 0.0F)
        ' The four corners are written in the order given, (0,0),(1,0),(0,1),(1,1), as codes 10 to
        ' 13.
        Drw.Add(4S, 0.0, 0.0, 0.0, 1.0, 0.0, 0.0, 0.0, 1.0, 0.0, 1.0, 1.0, 0.0, &HFFFFFF, "L")
        Assert.Equal(0, Drw.Run("/2000", Drw.StreamFile, "out.dxf"))
        Dim Dxf As String = File.ReadAllText(Path.Combine(Drw.Folder, "out.dxf"))

        Dim Header = Drawing.Objects(Dxf, "SECTION").First
        Assert.Equal({"AC1015"}, Header(1))
        ' The line-type scale written to the header is 10.
        Assert.Equal({10.0}, Drawing.Nums(Header, 40))
        Dim Lines = Drawing.Objects(Dxf, "LINE")
        Assert.Equal({0.0, 0.0, 10.0, 5.0}, Drawing.Nums(Lines(0), 10, 20, 11, 21))
        Assert.Equal({0.0, 5.0, 10.0, 0.0}, Drawing.Nums(Lines(1), 10, 20, 11, 21))
        Assert.Equal({"DASHED"}, Lines(0)(6))
        Assert.Empty(Lines(1)(6))
        Dim Ply = Drawing.Objects(Dxf, "LWPOLYLINE").Single
        Assert.Equal({1.0, 4.0, 4.0}, Drawing.Nums(Ply, 10))
        Assert.Equal({1.0, 1.0, 3.0}, Drawing.Nums(Ply, 20))
        Assert.Equal({0.25}, Drawing.Nums(Ply, 43))
        Assert.Equal({"1"}, Ply(70))
        Dim Cir = Drawing.Objects(Dxf, "CIRCLE").Single
        Assert.Equal({20.0, 20.0, 2.5}, Drawing.Nums(Cir, 10, 20, 40))
        Dim Sol = Drawing.Objects(Dxf, "SOLID").Single
        Assert.Equal({0.0, 0.0, 1.0, 0.0, 0.0, 1.0, 1.0, 1.0}, Drawing.Nums(Sol, 10, 20, 11, 21, 12, 22, 13, 23))

        ' Each entity sits ByLayer on the layer of its colour, which carries the colour; black stays unset.
        Dim Ents = Lines.Concat({Ply, Cir, Sol}).ToList
        Assert.Equal({"LINE 0,0,0", "LINE 255,0,0", "LINE 0,255,0", "LINE 0,0,255", "FILL 254,254,254"}, Ents.Select(Function(Ent) Ent(8).First))
        Assert.All(Ents, Sub(Ent) Assert.Equal({"256"}, Ent(62)))
        Dim Layers = Drawing.Objects(Dxf, "LAYER")
        Assert.Empty(Layer(Layers, "LINE 0,0,0")(420))
        ' The true colour puts red in the high byte: 255,0,0 is &HFF0000 = 16711680, 0,0,255 is
        ' 255, 254,254,254 is &HFEFEFE = 16711422.
        Assert.Equal({"16711680"}, Layer(Layers, "LINE 255,0,0")(420))
        Assert.Equal({"255"}, Layer(Layers, "LINE 0,0,255")(420))
        Assert.Equal({"16711422"}, Layer(Layers, "FILL 254,254,254")(420))

        ' Bounds (0,0)-(22.5,22.5): centre moved left by 30% of the width, height with 15% cushion.
        Dim VPort = Drawing.Objects(Dxf, "VPORT").Single
        Assert.Equal({"*Active"}, VPort(2))
        ' The circle reaches 22.5, so width and height are 22.5: x = 11.25 - 0.3 * 22.5 = 4.5, y =
        ' 11.25, height = 22.5 * 1.15 = 25.875.
        Assert.Equal({4.5, 11.25, 25.875}, Drawing.Nums(VPort, 12, 22, 40))
        ' A successful conversion deletes the stream file.
        Assert.False(File.Exists(Drw.StreamFile))
    End Sub

    <Fact>
    Public Sub Version2010WritesDwg()
        Dim Drw As New Drawing(False, False, False)
        Drw.Add(1S, 0.0, 0.0, 0.0, 1.0, 1.0, 0.0, 0, "L", "", 0.0F)
        Assert.Equal(0, Drw.Run("/2010", Drw.StreamFile, "out.dwg"))
        ' /2010 gives AC1024; out.dwg is read as text because it holds the DXF text.
        Assert.Equal({"AC1024"}, Drawing.Objects(File.ReadAllText(Path.Combine(Drw.Folder, "out.dwg")), "SECTION").First()(1))
    End Sub

    <Fact>
    Public Sub TextsBecomeMTextsOnTextLayers()
        Dim Drw As New Drawing(False, False, True)
        ' Palindromes, so that the demo reversal can't change them.
        AddText(Drw, "A: ", "ABBA", 0.0, &HFF)
        ' A rotation of pi/2 turns the MTEXT's X axis from (1,0,0) to (0,1,0).
        AddText(Drw, "B: ", "XYX", Math.PI / 2, &HFF0000)
        Assert.Equal(0, Drw.Run("/2000", Drw.StreamFile, "out.dxf"))
        Dim Txts = Drawing.Objects(File.ReadAllText(Path.Combine(Drw.Folder, "out.dxf")), "MTEXT")
        Assert.Equal({"A: ABBA", "B: XYX"}, Txts.Select(Function(Txt) Txt(1).Single))
        Assert.All(Txts, Sub(Txt) Assert.Equal({1.0, 2.0, 0.0, 0.5, 8.0, 5.0}, Drawing.Nums(Txt, 10, 20, 30, 40, 41, 71)))
        Assert.Equal({1.0, 0.0, 0.0}, Drawing.Nums(Txts(0), 11, 21, 31))
        Assert.Equal({0.0, 1.0, 0.0}, Drawing.Nums(Txts(1), 11, 21, 31))
        Assert.Equal({"TEXT 255,0,0", "TEXT 0,0,255"}, Txts.Select(Function(Txt) Txt(8).Single))
    End Sub

    <Fact>
    Public Sub DemoReversesSomeTextsButNoParagraphs()
        Dim Drw As New Drawing(False, False, False)
        ' Ten paragraphs take the demo counter past its largest step, so the next text is reversed.
        For Inx As Integer = 1 To 10
            AddText(Drw, "", "A\PB", 0.0, 0)
        Next
        ' The escapes are reversed as whole characters: \U+0041\U+0042 becomes \U+0042\U+0041, not
        ' a string read backwards.
        AddText(Drw, "", "\U+0041\U+0042", 0.0, 0)
        For Inx As Integer = 1 To 20
            AddText(Drw, "", "ab", 0.0, 0)
        Next
        Assert.Equal(0, Drw.Run("/2000", Drw.StreamFile, "out.dxf"))
        Dim Txts = Drawing.Objects(File.ReadAllText(Path.Combine(Drw.Folder, "out.dxf")), "MTEXT").Select(Function(Txt) Txt(1).Single).ToList
        Assert.All(Txts.Take(10), Sub(Txt) Assert.Equal("A\PB", Txt))
        Assert.Equal("\U+0042\U+0041", Txts(10))
        ' Among the twenty "ab" texts, some are reversed and some are not.
        Assert.Contains("ba", Txts.Skip(11))
        Assert.Contains("ab", Txts.Skip(11))
    End Sub

    <Fact>
    Public Sub HatchesTakeTheirScaledPatternsOrAreSolid()
        Dim Drw As New Drawing(True, False, False)
        ' Hatch of 4 corners, pattern ANSI31 at scale 2; the next one has 3 corners, pattern
        ' "dots" at scale 0.5.
        Drw.Add(5S, 4S, 0.0, 0.0, 4.0, 0.0, 4.0, 4.0, 0.0, 4.0, "ANSI31", 2.0F, 0.0, 0S, &HFF, "H")
        Drw.Add(5S, 3S, 10.0, 0.0, 14.0, 0.0, 12.0, 3.0, "dots", 0.5F, 0.0, 0S, &HFF0000, "H")
        Drw.Add(5S, 3S, 0.0, 0.0, 1.0, 0.0, 1.0, 1.0, "NOPATTERN", 1.0F, 0.0, 0S, &HFF, "H")
        Assert.Equal(0, Drw.Run("/2000", Drw.StreamFile, "out.dxf"))
        Dim Hats = Drawing.Objects(File.ReadAllText(Path.Combine(Drw.Folder, "out.dxf")), "HATCH")

        ' The pattern name comes out as DOTS for "dots", and the unknown NOPATTERN becomes a solid
        ' fill, flag 70 = 1.
        Assert.Equal({"ANSI31", "DOTS", "SOLID"}, Hats.Select(Function(Hat) Hat(2).Single))
        Assert.Equal({"0", "0", "1"}, Hats.Select(Function(Hat) Hat(70).Single))
        Assert.Equal({"FILL 255,0,0", "FILL 0,0,255", "FILL 255,0,0"}, Hats.Select(Function(Hat) Hat(8).Single))
        ' One outermost path of line edges, closed back to the first point (after the elevation point).
        Assert.Equal({"16"}, Hats(1)(92))
        ' Nums gathers all values of one code and then those of the next, so the leading 0 is the
        ' hatch's elevation point and 10, 14, 12 are the edge starts.
        Assert.Equal({0.0, 10.0, 14.0, 12.0}, Drawing.Nums(Hats(1), 10))
        Assert.Equal({0.0, 0.0, 0.0, 3.0}, Drawing.Nums(Hats(1), 20))
        Assert.Equal({14.0, 12.0, 10.0, 0.0, 3.0, 0.0}, Drawing.Nums(Hats(1), 11, 21))
        ' Pattern lines at the hatch's scale, offsets turned by their angle.
        Dim Off As Double = 0.125 * 2 * Math.Sqrt(0.5)
        ' ANSI31's offset of 0.125 across the line, times scale 2, turned by 45 degrees gives
        ' (-0.25 * sqrt 0.5, 0.25 * sqrt 0.5); it has no dashes (79 = 0).
        Assert.Equal({2.0, 45.0, 0.0, 0.0, -Off, Off, 0.0}, Drawing.Nums(Hats(0), 41, 53, 43, 44, 45, 46, 79), New Tolerance)
        ' At angle 0 nothing is turned, so the offset 0.03125 along and 0.0625 across and the
        ' dashes 0 and -0.0625 are simply halved.
        Assert.Equal({0.5, 0.0, 0.015625, 0.03125, 2.0, 0.0, -0.03125}, Drawing.Nums(Hats(1), 41, 53, 45, 46, 79, 49), New Tolerance)
        Assert.Empty(Hats(2)(78))
        Assert.Empty(Directory.GetFiles(Drw.Folder, "*.pat"))
    End Sub

    <Fact>
    Public Sub ImagesShareOneDefinitionPerFileAndMissingMetafilesAreSkipped()
        Dim Drw As New Drawing(False, False, False)
        Using Bmp As New Bitmap(40, 20)
            Bmp.Save(Path.Combine(Drw.Folder, "IMG1.PNG"), Imaging.ImageFormat.Png)
        End Using
        Using Bmp As New Bitmap(10, 10)
            Bmp.Save(Path.Combine(Drw.Folder, "IMG2.PNG"), Imaging.ImageFormat.Png)
        End Using
        ' Record 7 holds a file name, an insertion point, then the width and height in drawing
        ' units.
        Drw.Add(7S, "img1.png", 0.0, 0.0, 0.0, 10.0, 5.0)
        Drw.Add(8S, "missing.wmf", 0.0, 0.0, 0.0, 10.0, 5.0)
        Drw.Add(7S, "IMG2.PNG", 20.0, 0.0, 0.0, 5.0, 5.0)
        Drw.Add(7S, "IMG1.PNG", 0.0, 10.0, 0.0, 20.0, 10.0)
        Assert.Equal(0, Drw.Run("/2000", Drw.StreamFile, "out.dxf"))
        Dim Dxf As String = File.ReadAllText(Path.Combine(Drw.Folder, "out.dxf"))

        Dim Defs = Drawing.Objects(Dxf, "IMAGEDEF")
        ' img1.png and IMG1.PNG match ignoring case and share one definition; missing.wmf gives no
        ' definition and no image.
        Assert.Equal({"IMG1.PNG", "IMG2.PNG"}, Defs.Select(Function(Def) Def(1).Single))
        Assert.Equal({40.0, 20.0, 10.0, 10.0}, Defs.SelectMany(Function(Def) Drawing.Nums(Def, 10, 20)))
        Dim Imgs = Drawing.Objects(Dxf, "IMAGE")
        ' Pixel size is size over pixels: 10/40 = 0.25 and 5/20 = 0.25, 5/10 = 0.5, then 20/40 and
        ' 10/20 = 0.5.
        Assert.Equal({0.25, 0.25, 0.5, 0.5, 0.5, 0.5}, Imgs.SelectMany(Function(Img) Drawing.Nums(Img, 11, 22)))
        Assert.Equal({0.0, 10.0}, Drawing.Nums(Imgs(2), 10, 20))
        ' The third image points, through group 340, at the handle of the first definition.
        Assert.Equal({Defs(0)(5).Single, Defs(1)(5).Single, Defs(0)(5).Single}, Imgs.Select(Function(Img) Img(340).Single))
    End Sub

    ''' <summary>
    ''' Compares numbers written with up to 15 significant digits.
    ''' </summary>
    Private Class Tolerance
        Implements IEqualityComparer(Of Double)

        Public Overloads Function Equals(ByVal One As Double, ByVal Two As Double) As Boolean Implements IEqualityComparer(Of Double).Equals
            ' 1e-9 absorbs the rounding of values written as text, for example the sqrt 0.5
            ' offsets.
            Return Math.Abs(One - Two) < 0.000000001
        End Function

        Public Overloads Function GetHashCode(ByVal Num As Double) As Integer Implements IEqualityComparer(Of Double).GetHashCode
            ' Equal values by tolerance must hash alike, so every number gets the same hash and
            ' only Equals decides.
            Return 0
        End Function
    End Class
End Class
