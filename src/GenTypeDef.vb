' Converts points between flat number arrays, comma- or space-separated text, the module's own
' PointXYZ structure and the WW.Math Point3D type, and declares the enumerations and plain
' structures that hold drawing entities, layers, table cells and document properties. The
' converters keep no state and share nothing, and each builds a new result from its input, so they
' can be called in any order. STR2PNT is the one text parser: NEZ2PNT builds on it, and PNT2STR
' writes the comma format it reads. Most entity structures pair PointXYZ geometry with a handle,
' layer, color and an XdaLst string list, and their string, array and list members stay Nothing
' until a caller assigns them.
Imports WW.Math

Public Module GenTypeDef
#Region "Prototypes"
    ''' <summary>
    ''' Unpacks a flat run of numbers into points and hands them back through RetArr. When Is3D is
    ''' False it reads pairs and sets Z to PlnElv, and when it is True it reads triples. Example:
    ''' {1,2,3,4} with Is3D False and PlnElv 5 gives (1,2,5) and (3,4,5), while {1,2,3,4,5,6} with
    ''' Is3D True gives (1,2,3) and (4,5,6).
    ''' </summary>
    Public Function ACD2AXY(ByVal PrcArr As Double(), ByRef RetArr As PointXYZ(), ByVal Is3D As Boolean, Optional ByVal PlnElv As Double = 0.0) As Boolean
        ' BegIdx walks the flat array from index 0 whatever its lower bound, so a zero-based array
        ' is expected.
        Dim BegIdx As Long
        Dim InpLen As Long
        Dim OutLen As Long
        Dim PntCnt As Long
        Dim TmpArr As List(Of PointXYZ)
        Dim TmpPnt As PointXYZ

        'Initialize
        BegIdx = 0

        'Get the length
        InpLen = UBound(PrcArr) - LBound(PrcArr) + 1
        If Is3D = False Then
            ' The / operator gives a Double that is rounded when stored in a Long, so the input
            ' length should be a multiple of 2 here, and of 3 below. Example: 7 values give 3.5,
            ' which rounds to 4 points, and the fourth point then needs index 7, which is past the
            ' data.
            OutLen = InpLen / 2
        Else
            ' Example: 9 values give 3 points, and 6 values give 2.
            OutLen = InpLen / 3
        End If

        'Define the array
        TmpArr = New List(Of PointXYZ)

        'Build points
        For PntCnt = 0 To OutLen - 1
            'Get the data
            TmpPnt.X = PrcArr(BegIdx)
            TmpPnt.Y = PrcArr(BegIdx + 1)

            'Check for the elevation being associated with the points or not
            If Is3D = False Then
                'Set the elevation
                TmpPnt.Z = PlnElv

                'Update the index
                BegIdx += 2
            Else
                'Get the elevation
                TmpPnt.Z = PrcArr(BegIdx + 2)

                'Update the index
                BegIdx += 3
            End If

            'Add the item
            TmpArr.Add(TmpPnt)
        Next

        'Return the values
        RetArr = TmpArr.ToArray

        ' The result is always True, so bad input shows up as an exception from the loop and never
        ' as False.
        Return True
    End Function 'ACD2AXY
    ''' <summary>
    ''' Parses the text with STR2PNT and then swaps the first two values, leaving Z alone. Example:
    ''' "100,200,5" gives X = 200, Y = 100, Z = 5.
    ''' </summary>
    Public Function NEZ2PNT(ByVal PntStr As String) As PointXYZ
        'Get the point
        NEZ2PNT = STR2PNT(PntStr)

        'Swap the x and y coordinates
        Dim TmpCor As Double = NEZ2PNT.X
        ' The function name serves as the return variable, so the swap edits the value that is
        ' returned.
        NEZ2PNT.X = NEZ2PNT.Y
        NEZ2PNT.Y = TmpCor
    End Function 'NEZ2PNT
    ''' <summary>
    ''' Lays a point out as a new zero-based array of three Doubles in X, Y, Z order, the shape
    ''' ACD2AXY reads when Is3D is True. With no As clause the declared return type is Object, so
    ''' callers get the array boxed.
    ''' </summary>
    Public Function PNT2ACD(ByVal UsePnt As PointXYZ)
        Dim TmpArr(0 To 2) As Double

        'Get the values
        TmpArr(0) = UsePnt.X
        TmpArr(1) = UsePnt.Y
        TmpArr(2) = UsePnt.Z

        Return TmpArr
    End Function 'PNT2ACD
    ''' <summary>
    ''' Writes "X,Y,Z" with DecPlc fixed decimals and a decimal point in every culture, as STR2PNT reads it.
    ''' Example: (1.5, 2, -3) with DecPlc 2 gives "1.50,2.00,-3.00".
    ''' </summary>
    Public Function PNT2STR(ByVal UsePnt As PointXYZ, Optional ByVal DecPlc As Integer = 8) As String
        ' FmtStr is "0" when DecPlc is 0, which rounds each value to a whole number with no
        ' decimal point, and DecPlc 3 gives "0.000".
        Dim FmtStr As String
        Dim TmpStr As String = ""

        'Build the format string
        FmtStr = IIf(DecPlc = 0, "0", "0." & StrDup(DecPlc, "0"))

        'Add the x coordinate
        TmpStr = TmpStr & UsePnt.X.ToString(FmtStr, Globalization.CultureInfo.InvariantCulture)
        ' STR2PNT checks for commas first, so values written here parse back in the same order.
        TmpStr = TmpStr & ","
        TmpStr = TmpStr & UsePnt.Y.ToString(FmtStr, Globalization.CultureInfo.InvariantCulture)
        TmpStr = TmpStr & ","
        TmpStr = TmpStr & UsePnt.Z.ToString(FmtStr, Globalization.CultureInfo.InvariantCulture)

        Return TmpStr
    End Function 'PNT2STR
    ''' <summary>
    ''' Accepts "x,y" or "x,y,z", separated by commas or spaces and optionally in parentheses. A
    ''' comma wins over a space as the separator, so "1, 2" splits on the comma. Z is read only when
    ''' there are exactly three parts, and otherwise stays 0. Numbers take a decimal point in every
    ''' culture, and a part that is not a number throws a FormatException.
    ''' </summary>
    Public Function STR2PNT(ByVal PntStr As String) As PointXYZ
        ' CorLst holds the split parts. A leading space left by a comma split, as in "1, 2", is
        ' accepted by Double.Parse.
        Dim CorLst As String()
        Dim CorSep As String
        ' TmpPnt starts at (0,0,0), so text with no comma or space, such as "5" or an empty
        ' string, comes back as the origin and does not throw.
        Dim TmpPnt As New PointXYZ

        'Make sure the point is trimmed
        PntStr = PntStr.Trim

        'Strip any opening and closing characters
        PntStr = PntStr.Replace("(", "")
        ' Brackets are removed before the second trim, so spaces they enclosed are trimmed too: "(
        ' 1 2 )" becomes "1 2".
        PntStr = PntStr.Replace(")", "").Trim

        'Strip duplicate spaces
        ' One Replace pass can leave doubles behind (three spaces become two), so the loop below
        ' repeats until no pair of spaces remains.
        Do Until PntStr.Contains("  ") = False
            'Remove the duplicates
            PntStr = PntStr.Replace("  ", " ")
        Loop

        'Default the separator
        CorSep = ""

        'Set the separator
        If PntStr.Contains(",") = True Then
            'The coordinates are separated using commas
            CorSep = ","
        ElseIf PntStr.Contains(" ") = True Then
            'The coordinates are separated using spaces
            CorSep = " "
        End If

        'Check to see if the user selected a separator
        If CorSep.Length > 0 Then
            'Use the specified separator
            CorLst = PntStr.Split(CChar(CorSep))

            'Load the values
            TmpPnt.X = Double.Parse(CorLst(0), Globalization.CultureInfo.InvariantCulture)
            ' A trailing separator leaves an empty part, so "1," throws a FormatException here.
            ' Four or more parts, as in "1,2,3,4", leave Z at 0, and the extra parts are ignored.
            TmpPnt.Y = Double.Parse(CorLst(1), Globalization.CultureInfo.InvariantCulture)

            'Check for a z coordinate
            If CorLst.Length = 3 Then TmpPnt.Z = Double.Parse(CorLst(2), Globalization.CultureInfo.InvariantCulture)
        End If

        Return TmpPnt
    End Function 'STR2PNT
    ''' <summary>
    ''' Builds a point from separate values, and leaving Z out puts the point on the plane Z = 0.
    ''' </summary>
    Public Function XYZ2PNT(ByVal X As Double, ByVal Y As Double, Optional ByVal Z As Double = 0.0) As PointXYZ
        Dim TmpPnt As PointXYZ

        'Save the values
        TmpPnt.X = X
        TmpPnt.Y = Y
        TmpPnt.Z = Z

        Return TmpPnt
    End Function 'XYZ2PNT
    ''' <summary>
    ''' Copies a Point3D into the module's PointXYZ one coordinate at a time, and XYZ2P3D does the
    ''' reverse.
    ''' </summary>
    Public Function P3D2XYZ(ByVal OldPnt As Point3D) As PointXYZ
        Dim NewPnt As PointXYZ

        'Convert the point
        NewPnt.X = OldPnt.X
        NewPnt.Y = OldPnt.Y
        NewPnt.Z = OldPnt.Z

        Return NewPnt
    End Function 'P3D2XYZ
    ''' <summary>
    ''' Returns a new list in the same order as OldPts and leaves the input list unchanged.
    ''' </summary>
    Public Function P3D2XYZ(ByVal OldPts As List(Of Point3D)) As List(Of PointXYZ)
        ' NewPnt is reused on every pass. PointXYZ is a structure, so Add stores a copy and later
        ' passes do not change points already in the list.
        Dim NewPnt As PointXYZ
        Dim NewPts As List(Of PointXYZ)

        'Define the list
        NewPts = New List(Of PointXYZ)

        'Convert the points
        For Each OldPnt As Point3D In OldPts
            'Convert the point
            NewPnt.X = OldPnt.X
            NewPnt.Y = OldPnt.Y
            NewPnt.Z = OldPnt.Z

            'Add the point
            NewPts.Add(NewPnt)
        Next

        Return NewPts
    End Function 'P3D2XYZ
    ''' <summary>
    ''' Collects the points into a List and copies them out with ToArray, so an empty input array
    ''' gives an empty array.
    ''' </summary>
    Public Function P3D2XYZ(ByVal OldPts() As Point3D) As PointXYZ()
        Dim NewPnt As PointXYZ
        Dim NewPts As New List(Of PointXYZ)

        'Convert the points
        For Each OldPnt As Point3D In OldPts
            'Convert the point
            NewPnt.X = OldPnt.X
            NewPnt.Y = OldPnt.Y
            NewPnt.Z = OldPnt.Z

            'Add the point
            NewPts.Add(NewPnt)
        Next

        Return NewPts.ToArray
    End Function 'P3D2XYZ
    ''' <summary>
    ''' Builds the Point3D through its three-value constructor.
    ''' </summary>
    Public Function XYZ2P3D(ByVal OldPnt As PointXYZ) As Point3D
        Dim NewPnt As Point3D

        'Convert the point
        NewPnt = New Point3D(OldPnt.X, OldPnt.Y, OldPnt.Z)

        Return NewPnt
    End Function 'XYZ2P3D
    ''' <summary>
    ''' Each input point becomes a new Point3D, in the same order, in a new list.
    ''' </summary>
    Public Function XYZ2P3D(ByVal OldPts As List(Of PointXYZ)) As List(Of Point3D)
        Dim NewPnt As Point3D
        Dim NewPts As List(Of Point3D)

        'Define the list
        NewPts = New List(Of Point3D)

        'Convert the points
        For Each OldPnt As PointXYZ In OldPts
            'Convert the point
            NewPnt = New Point3D(OldPnt.X, OldPnt.Y, OldPnt.Z)

            'Add the point
            NewPts.Add(NewPnt)
        Next

        Return NewPts
    End Function 'XYZ2P3D
    ''' <summary>
    ''' Gathers the converted points in a List and returns them as a new array.
    ''' </summary>
    Public Function XYZ2P3D(ByVal OldPts() As PointXYZ) As Point3D()
        Dim NewPnt As Point3D
        Dim NewPts As New List(Of Point3D)

        'Convert the points
        For Each OldPnt As PointXYZ In OldPts
            'Convert the point
            NewPnt = New Point3D(OldPnt.X, OldPnt.Y, OldPnt.Z)

            'Add the point
            NewPts.Add(NewPnt)
        Next

        Return NewPts.ToArray
    End Function 'XYZ2P3D
#End Region

#Region "Enumerations"
    ''' <summary>
    ''' The record types of the drawing stream, read as Int16 by DwgCreate.Dummy_Load.
    ''' </summary>
    Public Enum EntTyp As Short
        DrwEnd = 0
        DrwLin = 1
        DrwPly = 2
        DrwTxt = 3
        DrwSol = 4
        DrwHat = 5
        DrwCir = 6
        Image = 7
        MFile = 8
    End Enum 'EntTyp
    Public Enum PlineType As Integer
        PolyLw = 0
        PolyFt = 1
        Poly2d = 2
        Poly3d = 3
    End Enum 'PlineType
#End Region

#Region "User Types"
    ''' <summary>
    ''' Holds the degree, minute and second parts as strings, so no number is parsed or checked
    ''' here.
    ''' </summary>
    Public Structure DmsData
        Dim Degrees As String
        Dim Minutes As String
        Dim Seconds As String
    End Structure
    Public Structure DsArc
        Dim Handle As Long
        Dim ArcMid As PointXYZ
        Dim ClkWis As Boolean
        Dim CenPnt As PointXYZ
        Dim BegAng As Double
        Dim BegPnt As PointXYZ
        Dim EndAng As Double
        Dim EndPnt As PointXYZ
        Dim Radius As Double
        Dim Layer As String
        Dim Color As Integer
        Dim Linetype As String
        Dim Lineweight As Single
        Dim Thickness As Double
        ''' <summary>
        ''' Like every XdaLst member, this list is Nothing in a new structure and must be created
        ''' before items are added.
        ''' </summary>
        Dim XdaLst As List(Of String)
    End Structure
    Public Structure DsAttribute
        Dim Handle As Long
        Dim InsPnt As PointXYZ
        Dim AliPnt As PointXYZ
        Dim Attach As Short
        Dim Tag As String
        Dim Text As String
        Dim Layer As String
        Dim Color As Integer
        Dim Height As Double
        Dim HorMod As Short
        Dim Width As Double
        Dim Rotation As Double
        Dim Style As String
        Dim VerMod As Short
        Dim XdaLst As List(Of String)
    End Structure
    Public Structure DsCell
        Dim AliVal As Integer
        Dim BakCol As Long
        Dim ForCol As Long
        Dim TxtHgt As Double
        Dim TxtStr As String
    End Structure
    Public Structure DsCircle
        Dim Handle As Long
        Dim CenPnt As PointXYZ
        Dim Radius As Double
        Dim Layer As String
        Dim Color As Integer
        Dim Linetype As String
        Dim Lineweight As Single
        Dim Thickness As Double
        Dim XdaLst As List(Of String)
    End Structure
    Public Structure DsDimension
        Dim Handle As Long
        Dim BegPnt As PointXYZ
        Dim EndPnt As PointXYZ
        Dim Layer As String
        Dim Color As Integer
        Dim Style As String
        Dim XdaLst As List(Of String)
    End Structure
    Public Structure DsEllipse
        Dim Handle As Long
        Dim CenPnt As PointXYZ
        Dim MajVec As PointXYZ
        Dim Ratio As Double
        Dim Layer As String
        Dim Color As Integer
        Dim Linetype As String
        Dim Lineweight As Single
        Dim Thickness As Double
        Dim XdaLst As List(Of String)
    End Structure
    Public Structure DsFace
        Dim Handle As Long
        Dim CorPt1 As PointXYZ
        Dim CorPt2 As PointXYZ
        Dim CorPt3 As PointXYZ
        Dim CorPt4 As PointXYZ
        Dim Layer As String
        Dim Color As Integer
        Dim XdaLst As List(Of String)
    End Structure
    Public Structure DsHatch
        Dim Handle As Long
        Dim BndPts() As PointXYZ
        Dim BndRetain As Boolean
        Dim Layer As String
        Dim Color As Integer
        Dim Elevation As Double
        Dim HpName As String
        Dim HpScale As Single
        Dim HpAngle As Double
        Dim HpDouble As Boolean
        Dim HndOut As List(Of Long)
        Dim HndInn As List(Of Long)
        Dim PtsOut As List(Of List(Of PointXYZ))
        Dim PtsInn As List(Of List(Of PointXYZ))
        Dim UseAssoc As Boolean
        Dim XdaLst As List(Of String)
    End Structure
    Public Structure DsImage
        Dim Handle As Long
        Dim ImgFil As String
        Dim InsPnt As PointXYZ
        Dim Height As Double
        Dim Width As Double
        Dim Scale As Double
        Dim Rotate As Double
        Dim Layer As String
        Dim Color As Integer
        Dim UseTrn As Boolean
        Dim BndPts() As PointXYZ
        Dim XdaLst As List(Of String)
    End Structure
    Public Structure DsInsert
        Dim Handle As Long
        Dim BlkNam As String
        Dim AnoNam As String
        Dim InsPnt As PointXYZ
        Dim Layer As String
        Dim Color As Integer
        Dim Scale As PointXYZ
        Dim Rotate As Double
        Dim HasAtt As Boolean
        Dim XdaLst As List(Of String)
    End Structure
    Public Structure DsLayer
        Dim Name As String
        Dim Color As Integer
        Dim ColorName As String
        Dim Description As String
        Dim IsFrozen As Boolean
        Dim IsLocked As Boolean
        Dim IsOff As Boolean
        Dim IsPlottable As Boolean
        Dim IsUsed As Boolean
        Dim Linetype As String
        Dim Lineweight As Single
        Dim PlotStyle As String
        Dim Transparency As Short
    End Structure
    Public Structure DsLine
        Dim Handle As Long
        Dim BegPnt As PointXYZ
        Dim EndPnt As PointXYZ
        Dim Layer As String
        Dim Color As Integer
        Dim Linetype As String
        Dim Lineweight As Single
        Dim Thickness As Double
        Dim XdaLst As List(Of String)
    End Structure
    Public Structure DsMline
        Dim Handle As Long
        Dim VtxPts() As PointXYZ
        Dim Closed As Boolean
        Dim Layer As String
        Dim Color As Integer
        Dim Linetype As String
        Dim Style As String
        Dim Scale As Double
        Dim XdaLst As List(Of String)
    End Structure
    Public Structure DsMtext
        Dim Handle As Long
        Dim InsPnt As PointXYZ
        Dim Attach As Short
        Dim Prefix As String
        Dim Text As String
        Dim Layer As String
        Dim Color As Integer
        Dim Height As Double
        Dim Width As Double
        Dim Rotation As Double
        Dim Style As String
        Dim Strikethru As Boolean
        Dim BoxHgt As Double
        Dim BoxWid As Double
        Dim NumLin As Short
        Dim XdaLst As List(Of String)
    End Structure
    Public Structure DsPixelWindow
        Dim Bottom As Short
        Dim CenterX As Short
        Dim CenterY As Short
        Dim Left As Short
        Dim Height As Short
        Dim Right As Short
        Dim Top As Short
        Dim Width As Short
    End Structure
    Public Structure DsPoint
        Dim Handle As Long
        Dim NodPnt As PointXYZ
        Dim Layer As String
        Dim Color As Integer
        Dim Thickness As Double
        Dim XdaLst As List(Of String)
    End Structure
    Public Structure DsPolyline
        Dim Handle As Long
        Dim VtxPts() As PointXYZ
        Dim HorBul() As Double
        Dim VerBul() As Double
        Dim WidBeg() As Double
        Dim WidEnd() As Double
        Dim Closed As Boolean
        Dim Layer As String
        Dim Color As Integer
        Dim Linetype As String
        Dim LtypeGen As Boolean
        Dim Thickness As Double
        Dim Width As Double
        Dim Type As Byte
        Dim XdaLst As List(Of String)
    End Structure
    Public Structure DsProps
        Dim Title As String
        Dim Subject As String
        Dim Author As String
        Dim Keywords As String
        Dim Comments As String
        Dim LastSavedBy As String
        Dim RevisionNumber As String
        Dim TotalEditingTime As String
        Dim Created As String
        Dim Modified As String
        Dim HyperlinkBase As String
        Dim Custom() As String '(Name, Value) Format
    End Structure
    Public Structure DsRectMesh
        Dim Handle As Long
        ''' <summary>
        ''' PntArr is a two-dimensional array and stays Nothing until a caller dimensions it.
        ''' </summary>
        Dim PntArr(,) As PointXYZ
        Dim Layer As String
        Dim Color As Integer
        Dim Type As Byte
        Dim RowCnt As Integer
        Dim ColCnt As Integer
        Dim TotCnt As Integer
        Dim TopWid As Double
        Dim BotWid As Double
        Dim LftHgt As Double
        Dim RgtHgt As Double
        Dim AvgWid As Double
        Dim AvgHgt As Double
        Dim TopInt As Double
        Dim BotInt As Double
        Dim LftInt As Double
        Dim RgtInt As Double
        Dim XdaLst As List(Of String)
    End Structure
    Public Structure DsSolid
        Dim Handle As Long
        Dim CorPt1 As PointXYZ
        Dim CorPt2 As PointXYZ
        Dim CorPt3 As PointXYZ
        Dim CorPt4 As PointXYZ
        Dim Layer As String
        Dim Color As Integer
        Dim XdaLst As List(Of String)
    End Structure
    Public Structure DsSpline
        Dim Handle As Long
        Dim VtxPts() As PointXYZ
        Dim Closed As Boolean
        Dim Layer As String
        Dim Color As Integer
        Dim Linetype As String
        Dim Width As Double
        Dim XdaLst As List(Of String)
    End Structure
    Public Structure DsTable
        Dim Handle As Long
        Dim InsPnt As PointXYZ
        Dim Style As String
        Dim NumRow As Long
        Dim NumCol As Long
        Dim RowHgt() As Double
        Dim ColWid() As Double
        ''' <summary>
        ''' Cells is a two-dimensional array of DsCell and stays Nothing until a caller dimensions
        ''' it.
        ''' </summary>
        Dim Cells(,) As DsCell
        Dim Layer As String
        Dim Color As Integer
        Dim XdaLst As List(Of String)
    End Structure
    Public Structure DsText
        Dim Handle As Long
        Dim InsPnt As PointXYZ
        Dim AliPnt As PointXYZ
        Dim Attach As Short
        Dim Text As String
        Dim Layer As String
        Dim Color As Integer
        Dim Height As Double
        Dim HorMod As Short
        Dim Width As Double
        Dim Rotation As Double
        Dim Style As String
        Dim VerMod As Short
        Dim XdaLst As List(Of String)
    End Structure
    ''' <summary>
    ''' PointXYZ is a value type. A new one is (0,0,0), and assigning or adding it copies all three
    ''' coordinates, which the converters above rely on when they reuse one local variable.
    ''' </summary>
    Public Structure PointXYZ
        Dim X As Double
        Dim Y As Double
        Dim Z As Double
    End Structure
#End Region
End Module
