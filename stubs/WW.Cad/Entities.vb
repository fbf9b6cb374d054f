' Stand-in for the WW.Cad library (WW.Cad.Model.Entities): the entities that Excel2DWG adds to a
' model, each keeping its geometry, giving the points that its bounds take in and writing itself
' as a DXF entity; and the store of hatch patterns.
Imports WW.Cad.IO
Imports WW.Cad.Model.Objects
Imports WW.Cad.Model.Tables
Imports WW.Math

Namespace Model.Entities
    Public MustInherit Class DxfEntity
        Implements IDisposable
        Public Property Color As System.Drawing.Color
        Public Property ColorSource As AttributeSource
        Public Property Layer As DxfLayer
        Public Property LineType As DxfLineType

        Friend MustOverride Function BoundPoints() As IEnumerable(Of Point3D)

        ''' <summary>
        ''' Writes the entity's groups, starting with WriteHead.
        ''' </summary>
        Friend MustOverride Sub WriteDxf(ByVal Out As DxfOut)

        ''' <summary>
        ''' Type, handle, layer ("0" when none is set), line type, then the colour: ByLayer (256)
        ''' when it comes from the layer or none is set, else the RGB as true colour.
        ''' </summary>
        Friend Sub WriteHead(ByVal Out As DxfOut, ByVal DxfTyp As String, ByVal SubCls As String)
            Out.Write(0, DxfTyp, 5, Out.Handle(Me), 100, "AcDbEntity", 8, If(Layer Is Nothing, "0", Layer.Name))
            If LineType IsNot Nothing Then Out.Write(6, LineType.Name)
            If ColorSource = AttributeSource.Layer OrElse Color.IsEmpty Then
                Out.Write(62, 256)
            Else
                Out.Write(420, Color.ToArgb And &HFFFFFF)
            End If
            Out.Write(100, SubCls)
        End Sub

        ''' <summary>
        ''' Nothing to free: an entity added to a model is still written.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class DxfLine
        Inherits DxfEntity
        Private ReadOnly BegPnt As Point3D
        Private ReadOnly EndPnt As Point3D

        Public Sub New(ByVal BegPnt As Point3D, ByVal EndPnt As Point3D)
            Me.BegPnt = BegPnt
            Me.EndPnt = EndPnt
        End Sub

        Friend Overrides Function BoundPoints() As IEnumerable(Of Point3D)
            Return {BegPnt, EndPnt}
        End Function

        Friend Overrides Sub WriteDxf(ByVal Out As DxfOut)
            WriteHead(Out, "LINE", "AcDbLine")
            Out.Write(10, BegPnt, 11, EndPnt)
        End Sub
    End Class

    Public Class DxfLwPolyline
        Inherits DxfEntity
        Public ReadOnly Property Vertices As New List(Of Point2D)
        Public Property ConstantWidth As Double
        Public Property Closed As Boolean
        Public Property Elevation As Double

        Friend Overrides Function BoundPoints() As IEnumerable(Of Point3D)
            Return Vertices.Select(Function(Vtx) New Point3D(Vtx.X, Vtx.Y, Elevation))
        End Function

        Friend Overrides Sub WriteDxf(ByVal Out As DxfOut)
            WriteHead(Out, "LWPOLYLINE", "AcDbPolyline")
            Out.Write(90, Vertices.Count, 70, If(Closed, 1, 0), 43, ConstantWidth, 38, Elevation)
            For Each Vtx As Point2D In Vertices
                Out.Write(10, Vtx)
            Next
        End Sub
    End Class

    Public Class DxfCircle
        Inherits DxfEntity
        Public Property Center As Point3D
        Public Property Radius As Double

        Friend Overrides Function BoundPoints() As IEnumerable(Of Point3D)
            Return {New Point3D(Center.X - Radius, Center.Y - Radius, Center.Z), New Point3D(Center.X + Radius, Center.Y + Radius, Center.Z)}
        End Function

        Friend Overrides Sub WriteDxf(ByVal Out As DxfOut)
            WriteHead(Out, "CIRCLE", "AcDbCircle")
            Out.Write(10, Center, 40, Radius)
        End Sub
    End Class

    ''' <summary>
    ''' Corners in DXF order: the fourth is written with code 13 after the third (12).
    ''' </summary>
    Public Class DxfSolid
        Inherits DxfEntity
        Public ReadOnly Property Points As New List(Of Point3D)

        Friend Overrides Function BoundPoints() As IEnumerable(Of Point3D)
            Return Points
        End Function

        Friend Overrides Sub WriteDxf(ByVal Out As DxfOut)
            WriteHead(Out, "SOLID", "AcDbTrace")
            For Inx As Integer = 0 To Points.Count - 1
                Out.Write(10 + Inx, Points(Inx))
            Next
        End Sub
    End Class
End Namespace
