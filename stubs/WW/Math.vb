' Stand-in for the WW library (WW.Math): the point and vector types that Excel2DWG and the
' WW.Cad stand-in use, holding their coordinates and nothing more.
Namespace Math
    Public Structure Point2D
        Public X As Double
        Public Y As Double

        Public Sub New(ByVal X As Double, ByVal Y As Double)
            Me.X = X
            Me.Y = Y
        End Sub
    End Structure

    Public Structure Point3D
        Public X As Double
        Public Y As Double
        Public Z As Double

        Public Sub New(ByVal X As Double, ByVal Y As Double, ByVal Z As Double)
            Me.X = X
            Me.Y = Y
            Me.Z = Z
        End Sub
    End Structure

    Public Structure Vector3D
        Public X As Double
        Public Y As Double
        Public Z As Double

        Public Sub New(ByVal X As Double, ByVal Y As Double, ByVal Z As Double)
            Me.X = X
            Me.Y = Y
            Me.Z = Z
        End Sub
    End Structure
End Namespace
