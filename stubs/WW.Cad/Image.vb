' Stand-in for the WW.Cad library (raster images): DxfImageDef, the picture file that images
' share, written once as a DXF IMAGEDEF, and DxfImage, a placing of it written as a DXF IMAGE.
Imports WW.Cad.IO
Imports WW.Cad.Model.Objects
Imports WW.Math

Namespace Model.Objects
    Public Class DxfImageDef
        Implements IDisposable
        Private ImgBmp As System.Drawing.Bitmap
        Public Property Filename As String
        Public Property ImageIsLoaded As Boolean

        ''' <summary>
        ''' The model is the one the definition is added to, through its Images.
        ''' </summary>
        Public Sub New(ByVal Model As DxfModel)
        End Sub

        ''' <summary>
        ''' The picture, read from Filename when it is to be loaded and not read yet (or freed).
        ''' </summary>
        Public ReadOnly Property Bitmap As System.Drawing.Bitmap
            Get
                If ImgBmp Is Nothing AndAlso ImageIsLoaded Then ImgBmp = New System.Drawing.Bitmap(Filename)
                Return ImgBmp
            End Get
        End Property

        ''' <summary>
        ''' The picture's width and height in pixels.
        ''' </summary>
        Friend ReadOnly Property PixSiz As Point2D
            Get
                Return New Point2D(Bitmap.Width, Bitmap.Height)
            End Get
        End Property

        Friend Sub WriteDxf(ByVal Out As DxfOut)
            Out.Write(0, "IMAGEDEF", 5, Out.Handle(Me), 100, "AcDbRasterImageDef", 90, 0, 1, Filename, 10, PixSiz, 11, New Point2D(1, 1), 280, 1, 281, 0)
        End Sub

        ''' <summary>
        ''' Frees the picture; Bitmap reads it again when asked.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If ImgBmp IsNot Nothing Then ImgBmp.Dispose()
            ImgBmp = Nothing
        End Sub
    End Class
End Namespace

Namespace Model.Entities
    Public Enum ImageDisplayFlags
        ShowImage = 1
    End Enum

    ''' <summary>
    ''' XAxis and YAxis are the size of one pixel along the picture's width and height.
    ''' </summary>
    Public Class DxfImage
        Inherits DxfEntity
        Private ReadOnly BndPts As New List(Of Point2D)
        Public Property ImageDef As DxfImageDef
        Public Property InsertionPoint As Point3D
        Public Property ImageDisplayFlags As ImageDisplayFlags
        Public Property XAxis As Vector3D
        Public Property YAxis As Vector3D

        ''' <summary>
        ''' Clips to the whole picture: corners at the outer edges of the first and last pixels.
        ''' </summary>
        Public Sub SetDefaultBoundaryVertices()
            BndPts.Clear()
            BndPts.Add(New Point2D(-0.5, -0.5))
            Dim PixSiz As Point2D = ImageDef.PixSiz
            BndPts.Add(New Point2D(PixSiz.X - 0.5, PixSiz.Y - 0.5))
        End Sub

        Friend Overrides Function BoundPoints() As IEnumerable(Of Point3D)
            Dim ImgWid As Double = ImageDef.PixSiz.X
            Dim ImgHgt As Double = ImageDef.PixSiz.Y
            Return From Inx In {0, 1} From Jnx In {0, 1}
                   Select New Point3D(InsertionPoint.X + Inx * ImgWid * XAxis.X + Jnx * ImgHgt * YAxis.X,
                                      InsertionPoint.Y + Inx * ImgWid * XAxis.Y + Jnx * ImgHgt * YAxis.Y,
                                      InsertionPoint.Z + Inx * ImgWid * XAxis.Z + Jnx * ImgHgt * YAxis.Z)
        End Function

        Friend Overrides Sub WriteDxf(ByVal Out As DxfOut)
            WriteHead(Out, "IMAGE", "AcDbRasterImage")
            Out.Write(90, 0, 10, InsertionPoint, 11, XAxis, 12, YAxis, 13, ImageDef.PixSiz)
            Out.Write(340, Out.Handle(ImageDef), 70, ImageDisplayFlags, 280, 0, 281, 50, 282, 50, 283, 0, 71, 1, 91, BndPts.Count)
            For Each Vtx As Point2D In BndPts
                Out.Write(14, Vtx)
            Next
        End Sub
    End Class
End Namespace
