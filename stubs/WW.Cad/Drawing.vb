' Stand-in for the WW.Cad library (WW.Cad.Drawing): the bounds of a model's entities.
Imports WW.Cad.Model
Imports WW.Cad.Model.Entities
Imports WW.Math

Namespace Drawing
    Public Class BoundsCalculator
        Public ReadOnly Property Bounds As New Bounds3D

        ''' <summary>
        ''' Widens Bounds by the points of every entity in the model.
        ''' </summary>
        Public Sub GetBounds(ByVal Model As DxfModel)
            For Each Ent As DxfEntity In Model.Entities
                For Each Pnt As Point3D In Ent.BoundPoints
                    Bounds.Update(Pnt)
                Next
            Next
        End Sub
    End Class

    ''' <summary>
    ''' A box around points. While it holds none, Center and Delta throw.
    ''' </summary>
    Public Class Bounds3D
        Private MinPnt As New Point3D(Double.MaxValue, Double.MaxValue, Double.MaxValue)
        Private MaxPnt As New Point3D(Double.MinValue, Double.MinValue, Double.MinValue)

        Friend Sub Update(ByVal Pnt As Point3D)
            MinPnt = New Point3D(System.Math.Min(MinPnt.X, Pnt.X), System.Math.Min(MinPnt.Y, Pnt.Y), System.Math.Min(MinPnt.Z, Pnt.Z))
            MaxPnt = New Point3D(System.Math.Max(MaxPnt.X, Pnt.X), System.Math.Max(MaxPnt.Y, Pnt.Y), System.Math.Max(MaxPnt.Z, Pnt.Z))
        End Sub

        Public ReadOnly Property Delta As Vector3D
            Get
                If MinPnt.X > MaxPnt.X Then Throw New InvalidOperationException("The bounds hold no point.")
                Return New Vector3D(MaxPnt.X - MinPnt.X, MaxPnt.Y - MinPnt.Y, MaxPnt.Z - MinPnt.Z)
            End Get
        End Property

        Public ReadOnly Property Center As Point3D
            Get
                Dim Dlt As Vector3D = Delta
                Return New Point3D(MinPnt.X + Dlt.X / 2, MinPnt.Y + Dlt.Y / 2, MinPnt.Z + Dlt.Z / 2)
            End Get
        End Property
    End Class
End Namespace
