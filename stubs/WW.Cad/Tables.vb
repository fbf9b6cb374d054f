' Stand-in for the WW.Cad library (WW.Cad.Model.Tables): the table records that Excel2DWG uses
' (line types, layers, text styles, viewports), each writing itself as a DXF table entry.
Imports WW.Cad.IO
Imports WW.Math

Namespace Model.Tables
    Public MustInherit Class DxfTableRecord
        Public ReadOnly Property Name As String

        Protected Sub New(ByVal Name As String)
            Me.Name = Name
        End Sub

        ''' <summary>
        ''' Writes the entry's groups, starting with its type, handle, subclass and name.
        ''' </summary>
        Friend MustOverride Sub WriteDxf(ByVal Out As DxfOut)

        Friend Sub WriteHead(ByVal Out As DxfOut, ByVal DxfTyp As String, ByVal SubCls As String)
            Out.Write(0, DxfTyp, 5, Out.Handle(Me), 100, "AcDbSymbolTableRecord", 100, SubCls, 2, Name, 70, 0)
        End Sub
    End Class

    ''' <summary>
    ''' Pattern holds dash lengths: positive draws, negative leaves a gap, 0 is a dot.
    ''' </summary>
    Public Class DxfLineType
        Inherits DxfTableRecord
        Private ReadOnly Description As String
        Private ReadOnly Pattern As Double()

        Public Sub New(ByVal Name As String, ByVal Description As String, ByVal Pattern As Double())
            MyBase.New(Name)
            Me.Description = Description
            Me.Pattern = Pattern
        End Sub

        Friend Overrides Sub WriteDxf(ByVal Out As DxfOut)
            WriteHead(Out, "LTYPE", "AcDbLinetypeTableRecord")
            Out.Write(3, Description, 72, 65, 73, Pattern.Length, 40, Pattern.Sum(Function(Len) System.Math.Abs(Len)))
            For Each Len As Double In Pattern
                Out.Write(49, Len, 74, 0)
            Next
        End Sub
    End Class

    Public Class DxfLayer
        Inherits DxfTableRecord
        Implements IDisposable
        Public Property Color As System.Drawing.Color

        Public Sub New(ByVal Name As String)
            MyBase.New(Name)
        End Sub

        Friend Overrides Sub WriteDxf(ByVal Out As DxfOut)
            WriteHead(Out, "LAYER", "AcDbLayerTableRecord")
            Out.Write(62, 7)
            If Not Color.IsEmpty Then Out.Write(420, Color.ToArgb And &HFFFFFF)
            Out.Write(6, "CONTINUOUS")
        End Sub

        ''' <summary>
        ''' Nothing to free: the layer stays in the model's table and is written.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class DxfTextStyle
        Inherits DxfTableRecord
        Public Property FontFilename As String = "txt"

        Public Sub New(ByVal Name As String)
            MyBase.New(Name)
        End Sub

        Friend Overrides Sub WriteDxf(ByVal Out As DxfOut)
            WriteHead(Out, "STYLE", "AcDbTextStyleTableRecord")
            Out.Write(40, 0, 41, 1, 50, 0, 71, 0, 42, 2.5, 3, FontFilename, 4, "")
        End Sub
    End Class

    Public Class DxfVPort
        Inherits DxfTableRecord
        Public Property Center As Point2D
        Public Property Height As Double

        Private Sub New(ByVal Name As String)
            MyBase.New(Name)
        End Sub

        ''' <summary>
        ''' The viewport that a drawing opens in.
        ''' </summary>
        Public Shared Function CreateActiveVPort() As DxfVPort
            Return New DxfVPort("*Active")
        End Function

        Friend Overrides Sub WriteDxf(ByVal Out As DxfOut)
            WriteHead(Out, "VPORT", "AcDbViewportTableRecord")
            Out.Write(10, New Point2D(0, 0), 11, New Point2D(1, 1), 12, Center, 40, Height, 41, 1)
        End Sub
    End Class
End Namespace
