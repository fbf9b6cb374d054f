Imports System.IO
Imports Xunit

''' <summary>
''' Runs the built program as a user does, on streams of each record type.
''' </summary>
Public Class ConvertTests
    Private Shared Function Layer(ByVal Layers As List(Of ILookup(Of Integer, String)), ByVal Name As String) As ILookup(Of Integer, String)
        Return Layers.Single(Function(Lay) Lay(2).First = Name)
    End Function

    <Fact>
    Public Sub NoArgumentsEndsAndWritesNothing()
        Dim Drw As New Drawing(False, False, False)
        Assert.Equal(0, Drawing.Start(Drw.Folder))
        Assert.Equal({"Excel2DWG.exe"}, Directory.GetFiles(Drw.Folder).Select(Function(Fil) Path.GetFileName(Fil)))
    End Sub

    <Fact>
    Public Sub Version2000WritesLinesPolylineCircleAndSolidOnColourLayers()
        Dim Drw As New Drawing(True, True, True)
        Drw.Add(1S, 0.0, 0.0, 0.0, 10.0, 5.0, 0.0, 0, "L", "DASHED", 0.5F)
        Drw.Add(1S, 0.0, 5.0, 0.0, 10.0, 0.0, 0.0, &HFF, "L", "", 0.5F)
        Drw.Add(2S, 3S, 1.0, 1.0, 4.0, 1.0, 4.0, 3.0, 0.25F, 1S, &HFF00, "L", "")
        Drw.Add(6S, 20.0, 20.0, 0.0, 2.5F, &HFF0000, "L", "", 0.0F)
        Drw.Add(4S, 0.0, 0.0, 0.0, 1.0, 0.0, 0.0, 0.0, 1.0, 0.0, 1.0, 1.0, 0.0, &HFFFFFF, "L")
        Assert.Equal(0, Drw.Run("/2000", Drw.StreamFile, "out.dxf"))
        Dim Dxf As String = File.ReadAllText(Path.Combine(Drw.Folder, "out.dxf"))

        Dim Header = Drawing.Objects(Dxf, "SECTION").First
        Assert.Equal({"AC1015"}, Header(1))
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
        Assert.Equal({"16711680"}, Layer(Layers, "LINE 255,0,0")(420))
        Assert.Equal({"255"}, Layer(Layers, "LINE 0,0,255")(420))
        Assert.Equal({"16711422"}, Layer(Layers, "FILL 254,254,254")(420))

        ' Bounds (0,0)-(22.5,22.5): centre moved left by 30% of the width, height with 15% cushion.
        Dim VPort = Drawing.Objects(Dxf, "VPORT").Single
        Assert.Equal({"*Active"}, VPort(2))
        Assert.Equal({4.5, 11.25, 25.875}, Drawing.Nums(VPort, 12, 22, 40))
        Assert.False(File.Exists(Drw.StreamFile))
    End Sub

    <Fact>
    Public Sub Version2010WritesDwg()
        Dim Drw As New Drawing(False, False, False)
        Drw.Add(1S, 0.0, 0.0, 0.0, 1.0, 1.0, 0.0, 0, "L", "", 0.0F)
        Assert.Equal(0, Drw.Run("/2010", Drw.StreamFile, "out.dwg"))
        Assert.Equal({"AC1024"}, Drawing.Objects(File.ReadAllText(Path.Combine(Drw.Folder, "out.dwg")), "SECTION").First()(1))
    End Sub
End Class
