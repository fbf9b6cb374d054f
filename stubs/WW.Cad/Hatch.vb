' Stand-in for the WW.Cad library (hatches): DxfHatch with its boundary paths of line edges, the
' hatch patterns and the shared store they are looked up in. A hatch is written as a DXF HATCH,
' its pattern lines at the hatch's scale, or as a solid fill when it has no pattern.
Imports WW.Cad.IO
Imports WW.Math

Namespace Model.Entities
    Public Enum BoundaryPathType
        Outermost = 16
    End Enum

    Public Class DxfHatch
        Inherits DxfEntity
        Public ReadOnly Property BoundaryPaths As New List(Of BoundaryPath)
        Public Property Pattern As DxfPattern
        Public Property Scale As Double = 1

        Public Class BoundaryPath
            Public Property Type As BoundaryPathType
            Public ReadOnly Property Edges As New List(Of LineEdge)

            Public Class LineEdge
                Friend ReadOnly BegPnt As Point2D
                Friend ReadOnly EndPnt As Point2D

                Public Sub New(ByVal BegPnt As Point2D, ByVal EndPnt As Point2D)
                    Me.BegPnt = BegPnt
                    Me.EndPnt = EndPnt
                End Sub
            End Class
        End Class

        Friend Overrides Function BoundPoints() As IEnumerable(Of Point3D)
            Return BoundaryPaths.SelectMany(Function(Pth) Pth.Edges).Select(Function(Edg) New Point3D(Edg.BegPnt.X, Edg.BegPnt.Y, 0))
        End Function

        Friend Overrides Sub WriteDxf(ByVal Out As DxfOut)
            WriteHead(Out, "HATCH", "AcDbHatch")
            Out.Write(10, New Point3D(0, 0, 0), 210, New Vector3D(0, 0, 1))
            Out.Write(2, If(Pattern Is Nothing, "SOLID", Pattern.Name), 70, If(Pattern Is Nothing, 1, 0), 71, 0, 91, BoundaryPaths.Count)
            For Each Pth As BoundaryPath In BoundaryPaths
                Out.Write(92, Pth.Type, 93, Pth.Edges.Count)
                For Each Edg As BoundaryPath.LineEdge In Pth.Edges
                    Out.Write(72, 1, 10, Edg.BegPnt, 11, Edg.EndPnt)
                Next
                Out.Write(97, 0)
            Next
            Out.Write(75, 0, 76, 1)
            If Pattern IsNot Nothing Then
                Out.Write(52, 0, 41, Scale, 77, 0, 78, Pattern.Lines.Count)
                For Each Lin As Double() In Pattern.Lines
                    ' The offset is given along and across the line: DXF wants it turned by the angle.
                    Dim Ang As Double = Lin(0) * System.Math.PI / 180
                    Dim OffX As Double = Lin(3) * System.Math.Cos(Ang) - Lin(4) * System.Math.Sin(Ang)
                    Dim OffY As Double = Lin(3) * System.Math.Sin(Ang) + Lin(4) * System.Math.Cos(Ang)
                    Out.Write(53, Lin(0), 43, Lin(1) * Scale, 44, Lin(2) * Scale, 45, OffX * Scale, 46, OffY * Scale, 79, Lin.Length - 5)
                    For Inx As Integer = 5 To Lin.Length - 1
                        Out.Write(49, Lin(Inx) * Scale)
                    Next
                Next
            End If
            Out.Write(98, 0)
        End Sub
    End Class

    ''' <summary>
    ''' A hatch pattern as a .pat file gives it: each line holds angle, origin x and y, offset
    ''' along and across the line, then the dash lengths.
    ''' </summary>
    Public Class DxfPattern
        Friend ReadOnly Name As String
        Friend ReadOnly Lines As New List(Of Double())

        Friend Sub New(ByVal Name As String)
            Me.Name = Name
        End Sub
    End Class

    ''' <summary>
    ''' The patterns known to every hatch, found by name ignoring case.
    ''' </summary>
    Public NotInheritable Class DxfPatternStore
        Private Shared ReadOnly PatDic As New Dictionary(Of String, DxfPattern)(StringComparer.OrdinalIgnoreCase)

        Public Shared Sub Add(ByVal Patterns As IEnumerable(Of DxfPattern))
            For Each Pat As DxfPattern In Patterns
                PatDic(Pat.Name) = Pat
            Next
        End Sub

        ''' <summary>
        ''' Nothing when no pattern of that name was added.
        ''' </summary>
        Public Shared Function GetPatternWithName(ByVal Name As String) As DxfPattern
            Dim Pat As DxfPattern = Nothing
            PatDic.TryGetValue(Name, Pat)
            Return Pat
        End Function
    End Class
End Namespace
