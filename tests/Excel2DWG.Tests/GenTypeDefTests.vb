Imports WW.Math

''' <summary>
''' GenTypeDef's point conversions and DwgCreate's PntIsFlat and Rad2Deg, as their comments state them.
''' </summary>
Public Class GenTypeDefTests
    ''' <summary>
    ''' Each test builds its expected points with XYZ2PNT and compares them by value, so every
    ''' result here also depends on XYZ2PNT and on point equality. The culture check switches the
    ''' current thread's culture and puts it back in Finally, so later tests on the same thread
    ''' still run under the old culture.
    ''' </summary>
    <Fact>
    Public Sub Str2PntSplitsOnCommasOrSpaces()
        Assert.Equal(XYZ2PNT(1, 2, 3), STR2PNT(" (1,2,3) "))
        Assert.Equal(XYZ2PNT(1, 2, 3), STR2PNT("1   2 3"))
        Assert.Equal(XYZ2PNT(1, 2), STR2PNT("1, 2"))
        ' With more than three numbers only a two-value point of the first two comes back, and a
        ' single number gives the origin.
        Assert.Equal(XYZ2PNT(1, 2), STR2PNT("1,2,3,4"))
        Assert.Equal(XYZ2PNT(0, 0), STR2PNT("5"))
        Assert.Throws(Of FormatException)(Function() STR2PNT("a,2"))
        ' North-east order swaps the first two values: 10,20,5 becomes X 20, Y 10.
        Assert.Equal(XYZ2PNT(20, 10, 5), NEZ2PNT("10,20,5"))
    End Sub

    <Fact>
    Public Sub Pnt2StrAndPnt2AcdGiveTheThreeValues()
        Assert.Equal("1.50,2.00,-3.00", PNT2STR(XYZ2PNT(1.5, 2, -3), 2))
        ' Zero decimals rounds each value, so 1.4 gives 1 and 2.6 gives 3.
        Assert.Equal("1,3,-3", PNT2STR(XYZ2PNT(1.4, 2.6, -3), 0))
        Assert.Equal({1.5, 2.0, -3.0}, PNT2ACD(XYZ2PNT(1.5, 2, -3)))
        ' A culture with a decimal comma changes neither the text nor what STR2PNT reads back.
        Dim OldCul As CultureInfo = CultureInfo.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
        Try
            Assert.Equal("1.50,2.00,-3.00", PNT2STR(XYZ2PNT(1.5, 2, -3), 2))
            Assert.Equal(XYZ2PNT(1.5, 2, -3), STR2PNT("1.50,2.00,-3.00"))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = OldCul
        End Try
    End Sub

    <Fact>
    Public Sub Acd2AxyReadsPairsWithElevationOrTriples()
        Dim Pts As PointXYZ() = Nothing
        Assert.True(ACD2AXY({1, 2, 3, 4, 5, 6}, Pts, False, 7))
        Assert.Equal({XYZ2PNT(1, 2, 7), XYZ2PNT(3, 4, 7), XYZ2PNT(5, 6, 7)}, Pts)
        ' With True the six numbers are read as XYZ triples, giving two points; with False they
        ' are read as pairs at elevation 7, giving three.
        Assert.True(ACD2AXY({1, 2, 3, 4, 5, 6}, Pts, True))
        Assert.Equal({XYZ2PNT(1, 2, 3), XYZ2PNT(4, 5, 6)}, Pts)
        Assert.True(ACD2AXY({}, Pts, False))
        Assert.Empty(Pts)
    End Sub

    <Fact>
    Public Sub Point3DConversionsKeepValuesAndOrder()
        Dim Xyz As PointXYZ() = {XYZ2PNT(1, 2, 3), XYZ2PNT(4, 5, 6)}
        Dim P3d As Point3D() = {New Point3D(1, 2, 3), New Point3D(4, 5, 6)}
        Assert.Equal(Xyz(1), P3D2XYZ(P3d(1)))
        Assert.Equal(P3d(1), XYZ2P3D(Xyz(1)))
        Assert.Equal(Xyz, P3D2XYZ(P3d))
        Assert.Equal(P3d, XYZ2P3D(Xyz))
        Assert.Equal(Xyz, P3D2XYZ(P3d.ToList))
        Assert.Equal(P3d, XYZ2P3D(Xyz.ToList))
    End Sub

    <Fact>
    Public Sub PntIsFlatAndRad2Deg()
        Using Frm As New DwgCreate
            Assert.True(Frm.PntIsFlat({XYZ2PNT(0, 0, 1), XYZ2PNT(1, 1, 1), XYZ2PNT(2, 2, 1)}))
            ' The first point's Z of 0 differs from the others' 1, so the points are not flat.
            Assert.False(Frm.PntIsFlat({XYZ2PNT(0, 0, 0), XYZ2PNT(1, 1, 1), XYZ2PNT(2, 2, 1)}))
            Assert.Equal(0.0, Frm.Rad2Deg(0))
            Assert.Equal(180.0, Frm.Rad2Deg(Math.PI))
        End Using
    End Sub
End Class
