' Stand-in for the WW.Cad library (WW.Cad.Model.Entities.DxfMText): multi-line text, kept with
' its placing and written as a DXF MTEXT in the Standard style.
Imports WW.Cad.IO
Imports WW.Math

Namespace Model.Entities
    Public Class DxfMText
        Inherits DxfEntity
        Private ReadOnly Text As String
        Private ReadOnly InsPnt As Point3D
        Private ReadOnly Height As Double
        Public Property AttachmentPoint As Short = 1
        Public Property XAxis As New Vector3D(1, 0, 0)
        Public Property Width As Double

        Public Sub New(ByVal Text As String, ByVal InsPnt As Point3D, ByVal Height As Double)
            Me.Text = Text
            Me.InsPnt = InsPnt
            Me.Height = Height
        End Sub

        Friend Overrides Function BoundPoints() As IEnumerable(Of Point3D)
            Return {InsPnt}
        End Function

        Friend Overrides Sub WriteDxf(ByVal Out As DxfOut)
            WriteHead(Out, "MTEXT", "AcDbMText")
            Out.Write(10, InsPnt, 40, Height, 41, Width, 71, AttachmentPoint, 72, 1, 1, Text, 7, "Standard", 11, XAxis)
        End Sub
    End Class
End Namespace
