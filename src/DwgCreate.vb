''' <summary>
''' Converts a binary drawing-description file into a DXF or DWG drawing, using the WW.Cad model
''' classes. The form's Load handler reads the file record by record and builds CAD entities from
''' it. Each entity is passed through CheckSetColor, which can move it onto a layer named after its
''' colour. Metafile records are split into point lists by MetaFileCallBack, which writes them to
''' the shared WrkLst, and the Load handler reads them back as polylines. The output file is then
''' written, the temporary inputs are deleted, and the program ends; the form itself is never shown.
''' </summary>
Public Class DwgCreate

    ''' <summary>
    ''' When True, the text branch reverses some text strings, and the first reversal threshold is
    ''' drawn at random.
    ''' </summary>
    Const IsDemo As Boolean = True  ' True = Create a Demo Release
    ''' <summary>
    ''' DemMin and DemMax bound the random threshold: CInt(Rnd() * DemMax) gives 0 to 9, and
    ''' Math.Max lifts that to 2 to 9.
    ''' </summary>
    Const DemMin As Integer = 2     ' Minimum Demo reversal
    Const DemMax As Integer = 9     ' Maximum Demo reversal
    ''' <summary>
    ''' Stays empty until the first hatch record arrives. Once it is set, the pattern file has been
    ''' written and loaded into the pattern store, so later hatches skip that step. It is also added
    ''' to the list of files deleted at the end.
    ''' </summary>
    Dim PatFil As String = ""       ' Pattern File Name in User Temp Folder
    ''' <summary>
    ''' Counts text records since the last reversal and is compared against DemRev; it is reset to 0
    ''' only when a reversal actually happens.
    ''' </summary>
    Dim DemCnt As Integer = 0       ' Demo reversal counter
    Dim DemRev As Integer = 5       ' Demo reversal value
    ''' <summary>
    ''' Filled by MetaFileCallBack during EnumerateMetafile and read back right afterwards by the
    ''' metafile branch; it is cleared before each metafile is read.
    ''' </summary>
    Dim WrkLst As New List(Of String) ' Working List
    Dim ImgCnt As Integer = 0       ' Unique Image Number Counter
    ''' <summary>
    ''' Maps an upper-cased image path to its position in DxfMod.Images. ImgCnt goes up in step with
    ''' each Images.Add here, so the stored number is the index that the later Images.Item lookup
    ''' uses.
    ''' </summary>
    Dim ImgDic As New Dictionary(Of String, Integer)  ' Image Dictionary for unique image names and index numbers

    ''' <summary>
    ''' Does the whole conversion in one pass. The command-line arguments are read in order:
    ''' argument 0 is a version switch, argument 1 is the binary input file, and argument 2 is the
    ''' output path. With no arguments the handler goes straight to End.
    ''' </summary>
    Private Sub Dummy_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        ' The window is made fully transparent, so the run shows no UI except the error message
        ' box.
        Me.Opacity = 0.0 ' Set transparent

        If My.Application.CommandLineArgs.Count > 0 Then

            If IsDemo Then
                ' Create Demo Release
                DemRev = CInt(Rnd() * DemMax)                   ' Maximum Demo Reversal
                ' Example: Rnd() = 0.1 gives CInt(0.9) = 1, which is raised to 2; Rnd() = 0.97
                ' gives 9.
                DemRev = Math.Max(DemRev, DemMin)               ' Minimum Demo Reversal
            End If

            Dim DxfMod As WW.Cad.Model.DxfModel = Nothing       ' Create an empty model
            Dim DelLst As List(Of String) = New List(Of String) ' Temp File List of Files to Delete

            ' file format handling
            Select Case My.Application.CommandLineArgs(0)
                ' The switch picks the DXF version the model is built for; the writer later saves
                ' in that version.
                Case "/2000"
                    ' Version 2000
                    DxfMod = New WW.Cad.Model.DxfModel(WW.Cad.Model.DxfVersion.AC1015)
                Case "/2004"
                    ' Version 2004
                    DxfMod = New WW.Cad.Model.DxfModel(WW.Cad.Model.DxfVersion.AC1018)
                Case "/2007"
                    ' Version 2007
                    DxfMod = New WW.Cad.Model.DxfModel(WW.Cad.Model.DxfVersion.AC1021)
                Case "/2010"
                    ' Version 2010
                    DxfMod = New WW.Cad.Model.DxfModel(WW.Cad.Model.DxfVersion.AC1024)
            End Select

            ' add all defaults and custom line types
            Dim LnTypLst As New Dictionary(Of String, Double()) ' Line Type List
            ' Each array is a line-type pattern: positive values are dashes, negative values are
            ' gaps, and 0 is a dot. For example, DASHDOT is a 0.5 dash, a 0.25 gap, a dot, then a
            ' 0.25 gap, which repeats every 1.0 unit before LineTypeScale is applied.
            LnTypLst.Add("DASHED", New Double() {0.5, -0.25})
            LnTypLst.Add("DASHDOT", New Double() {0.5, -0.25, 0, -0.25})
            LnTypLst.Add("DIVIDE", New Double() {0.5, -0.25, 0, -0.25, 0, -0.25})
            LnTypLst.Add("DOT", New Double() {0, -0.25})
            For Each Ln In LnTypLst
                ' The key is used as both the line-type name and its description. Record line
                ' types are later looked up by this same name.
                DxfMod.LineTypes.Add(New WW.Cad.Model.Tables.DxfLineType(Ln.Key, Ln.Key, Ln.Value))
            Next

            ' set model related settings (factor proportional to drawing extents)
            DxfMod.Header.LineTypeScale = 10
            ' Every text entity uses the Standard style, so this sets the font for all text in the
            ' output.
            DxfMod.TextStyles("Standard").FontFilename = "ROMANS.shx"

            ' create reader and read file
            Dim InpFil As String = My.Application.CommandLineArgs(1)
            ' Stream layout: three Int16 flags, then records that each start with an Int16 type
            ' code. Strings are stored as an Int16 count followed by that many characters. Reading
            ' stops after the DrwEnd record.
            Dim objReader As New System.IO.BinaryReader(System.IO.File.Open(InpFil, IO.FileMode.Open))

            ' read checkboxes from stream
            Dim DrwFil As Boolean = (objReader.ReadInt16 <> 0)
            Dim BwPatt As Boolean = (objReader.ReadInt16 <> 0)
            Dim ChkCol As Boolean = (objReader.ReadInt16 <> 0)

            Dim ObjTyp As Short
            Dim PntSiz As Short
            ' continue reading until end-of-file mark is read
            Do
                ' read next object type
                ObjTyp = objReader.ReadInt16
                ' There is no Case Else. A type code not listed here, including DrwEnd, reads
                ' nothing more before the loop test.
                Select Case ObjTyp
                    Case GenTypeDef.EntTyp.DrwLin
                        ' Draw Line
                        Dim DrwLin As New GenTypeDef.DsLine
                        DrwLin.BegPnt.X = objReader.ReadDouble
                        DrwLin.BegPnt.Y = objReader.ReadDouble
                        DrwLin.BegPnt.Z = objReader.ReadDouble
                        DrwLin.EndPnt.X = objReader.ReadDouble
                        DrwLin.EndPnt.Y = objReader.ReadDouble
                        DrwLin.EndPnt.Z = objReader.ReadDouble
                        DrwLin.Color = objReader.ReadInt32
                        ' The Int16 is read first, as the character count, and then that many
                        ' characters are read. The same pattern is used for every string field
                        ' below.
                        DrwLin.Layer = New String(objReader.ReadChars(objReader.ReadInt16))
                        DrwLin.Linetype = New String(objReader.ReadChars(objReader.ReadInt16))
                        DrwLin.Lineweight = objReader.ReadSingle

                        Dim LinBeg As New WW.Math.Point3D(DrwLin.BegPnt.X, DrwLin.BegPnt.Y, DrwLin.BegPnt.Z)
                        Dim LinEnd As New WW.Math.Point3D(DrwLin.EndPnt.X, DrwLin.EndPnt.Y, DrwLin.EndPnt.Z)
                        Using MyLin As New WW.Cad.Model.Entities.DxfLine(LinBeg, LinEnd)
                            ' The Int32 colour is in OLE/COLORREF form, with red in the low byte.
                            MyLin.Color = System.Drawing.ColorTranslator.FromOle(DrwLin.Color)
                            CheckSetColor(BwPatt, DxfMod, MyLin, "LINE")
                            ' An empty line-type name keeps the entity's default line type. Any
                            ' other name is looked up in DxfMod.LineTypes, which holds the four
                            ' types added above.
                            If DrwLin.Linetype.Length > 0 Then MyLin.LineType = DxfMod.LineTypes(DrwLin.Linetype)
                            DxfMod.Entities.Add(MyLin)
                        End Using
                    Case GenTypeDef.EntTyp.DrwPly
                        ' Draw Polyline
                        Dim DrwPly As New GenTypeDef.DsPolyline
                        ' The vertex count comes first, and the four arrays are sized from it.
                        ' Only X and Y are read for each vertex.
                        PntSiz = objReader.ReadInt16   ' Refdim(.n) containing number of Pnts in Arr
                        ReDim DrwPly.VtxPts(0 To PntSiz - 1)
                        ReDim DrwPly.HorBul(0 To PntSiz - 1)
                        ReDim DrwPly.WidBeg(0 To PntSiz - 1)
                        ReDim DrwPly.WidEnd(0 To PntSiz - 1)
                        For I As Short = 0 To PntSiz - 1
                            DrwPly.VtxPts(I).X = objReader.ReadDouble
                            DrwPly.VtxPts(I).Y = objReader.ReadDouble
                        Next I
                        DrwPly.Width = objReader.ReadSingle
                        ' Only the value 1 marks the polyline as closed; any other value leaves it
                        ' open.
                        DrwPly.Closed = (objReader.ReadInt16 = 1)
                        DrwPly.Color = objReader.ReadInt32
                        DrwPly.Layer = New String(objReader.ReadChars(objReader.ReadInt16))
                        DrwPly.Linetype = New String(objReader.ReadChars(objReader.ReadInt16))

                        Using MyPly As New WW.Cad.Model.Entities.DxfLwPolyline
                            ' * Set Constant Width to Read in one Width (not every vertex).
                            For Each Pt As GenTypeDef.PointXYZ In DrwPly.VtxPts
                                MyPly.Vertices.Add(New WW.Math.Point2D(Pt.X, Pt.Y))
                            Next
                            ' A single constant width is applied to the whole polyline, instead of
                            ' a start and end width per vertex.
                            MyPly.ConstantWidth = DrwPly.Width
                            MyPly.Closed = DrwPly.Closed
                            MyPly.Elevation = DrwPly.VtxPts(0).Z           ' Get Elevation
                            MyPly.Color = System.Drawing.ColorTranslator.FromOle(DrwPly.Color)
                            CheckSetColor(BwPatt, DxfMod, MyPly, "LINE")
                            If DrwPly.Linetype.Length > 0 Then MyPly.LineType = DxfMod.LineTypes(DrwPly.Linetype)
                            DxfMod.Entities.Add(MyPly)
                        End Using
                    ' Text record order: insertion point, width, height, attachment, rotation,
                    ' prefix, a skipped block, text, style, colour, layer, strikethrough, and one
                    ' more string.
                    Case GenTypeDef.EntTyp.DrwTxt
                        ' Draw Text
                        Dim WrkPrf As String = ""
                        Dim DrwTxt As New GenTypeDef.DsMtext
                        DrwTxt.InsPnt.X = objReader.ReadDouble
                        DrwTxt.InsPnt.Y = objReader.ReadDouble
                        DrwTxt.InsPnt.Z = objReader.ReadDouble
                        DrwTxt.Width = objReader.ReadDouble
                        DrwTxt.Height = objReader.ReadDouble
                        DrwTxt.Attach = objReader.ReadInt16
                        DrwTxt.Rotation = objReader.ReadDouble
                        ' Rotation arrives in radians and is stored in degrees. For example,
                        ' 1.5708 becomes about 90.0002, which the Select Case below treats as 90.
                        If DrwTxt.Rotation <> 0 Then DrwTxt.Rotation = DrwTxt.Rotation / Math.PI * 180
                        DrwTxt.Prefix = New String(objReader.ReadChars(objReader.ReadInt16))
                        ' An Int16 byte count is read, and the stream seeks forward that many
                        ' bytes to skip a block that is not used.
                        objReader.BaseStream.Seek(objReader.ReadInt16, IO.SeekOrigin.Current)
                        DrwTxt.Text = New String(objReader.ReadChars(objReader.ReadInt16))
                        DrwTxt.Style = New String(objReader.ReadChars(objReader.ReadInt16))
                        DrwTxt.Color = objReader.ReadInt32
                        DrwTxt.Layer = New String(objReader.ReadChars(objReader.ReadInt16))
                        DrwTxt.Strikethru = (objReader.ReadInt16 <> 0)
                        ' The last string is read into WrkPrf, which keeps the stream position
                        ' correct for the next record.
                        WrkPrf = New String(objReader.ReadChars(objReader.ReadInt16))
                        If IsDemo Then
                            ' Create Demo Release
                            DemCnt += 1
                            ' Reversal happens on the DemRev-th text record since the last reset.
                            ' For example, with DemRev = 3, the third text record is changed.
                            If DemCnt >= DemRev Then
                                ' Reverse Characters
                                If DrwTxt.Text.StartsWith("\U+") Then
                                    DrwTxt.Text = DrwTxt.Text.Replace("\U+", "¦\U+")        ' Add Brocken Character
                                    Dim TkSpl As List(Of String) = New _
                                        List(Of String)(DrwTxt.Text.Split("¦"))             ' Split at Brocken Character
                                    TkSpl.Reverse()                                         ' Reverse order
                                    DrwTxt.Text = Join(TkSpl.ToArray, "")                   ' Join a String
                                    DemCnt = 0
                                ElseIf Not DrwTxt.Text.Contains("\P") Then
                                    DrwTxt.Text = StrReverse(DrwTxt.Text)
                                    DemCnt = 0
                                End If
                                ' A new threshold is drawn once the count reaches DemRev, whether
                                ' or not this text was changed.
                                DemRev = CInt(Rnd() * DemMax)               ' Maximum Demo Reversal
                                DemRev = Math.Max(DemRev, DemMin)           ' Minimum Demo Reversal
                            End If
                        End If
                        ' The prefix is prepended to the text after any reversal, so the prefix
                        ' itself is never reversed.
                        Using MyTxt As New WW.Cad.Model.Entities.DxfMText _
                            (DrwTxt.Prefix & DrwTxt.Text, New _
                            WW.Math.Point3D(DrwTxt.InsPnt.X, DrwTxt.InsPnt.Y, DrwTxt.InsPnt.Z), DrwTxt.Height)

                            MyTxt.AttachmentPoint = DrwTxt.Attach
                            With DrwTxt
                                ' Angles within ±0.5° of 0, 90, 180 or 270 get exact axis vectors,
                                ' which removes the rounding left by the radian conversion. All
                                ' other angles use cos and sin. For example, 30° gives (0.866,
                                ' 0.5, 0).
                                Select Case .Rotation
                                    Case 0
                                        MyTxt.XAxis = New WW.Math.Vector3D(1, 0, 0)               ' Rotation = Rotation
                                    Case 89.5 To 90.5
                                        MyTxt.XAxis = New WW.Math.Vector3D(0, 1, 0)               ' Rotation = Rotation - 90 (1.5708)
                                    Case 179.5 To 180.5
                                        MyTxt.XAxis = New WW.Math.Vector3D(-1, 0, 0)              ' Rotation = Rotation - 180 (3.1416)
                                    Case 269.5 To 270.5
                                        MyTxt.XAxis = New WW.Math.Vector3D(0, -1, 0)              ' Rotation = Rotation - 270 (4.7124)
                                    Case Else
                                        MyTxt.XAxis = New WW.Math.Vector3D(Math.Cos(.Rotation * Math.PI / 180), Math.Sin(.Rotation * Math.PI / 180), 0)
                                End Select
                            End With
                            MyTxt.Width = DrwTxt.Width
                            MyTxt.Color = System.Drawing.ColorTranslator.FromOle(DrwTxt.Color)
                            ' Text uses the ChkCol flag and the "TEXT" layer prefix.
                            CheckSetColor(ChkCol, DxfMod, MyTxt, "TEXT")
                            DxfMod.Entities.Add(MyTxt)
                        End Using
                    Case GenTypeDef.EntTyp.DrwSol
                        ' Draw Solid
                        Dim DrwSol As New GenTypeDef.DsSolid
                        DrwSol.CorPt1.X = objReader.ReadDouble
                        DrwSol.CorPt1.Y = objReader.ReadDouble
                        DrwSol.CorPt1.Z = objReader.ReadDouble
                        DrwSol.CorPt2.X = objReader.ReadDouble
                        DrwSol.CorPt2.Y = objReader.ReadDouble
                        DrwSol.CorPt2.Z = objReader.ReadDouble
                        DrwSol.CorPt3.X = objReader.ReadDouble
                        DrwSol.CorPt3.Y = objReader.ReadDouble
                        DrwSol.CorPt3.Z = objReader.ReadDouble
                        DrwSol.CorPt4.X = objReader.ReadDouble
                        DrwSol.CorPt4.Y = objReader.ReadDouble
                        DrwSol.CorPt4.Z = objReader.ReadDouble
                        DrwSol.Color = objReader.ReadInt32
                        DrwSol.Layer = New String(objReader.ReadChars(objReader.ReadInt16))
                        Using MySol As New WW.Cad.Model.Entities.DxfSolid
                            MySol.Points.Add(New WW.Math.Point3D(DrwSol.CorPt1.X, DrwSol.CorPt1.Y, DrwSol.CorPt1.Z))
                            MySol.Points.Add(New WW.Math.Point3D(DrwSol.CorPt2.X, DrwSol.CorPt2.Y, DrwSol.CorPt2.Z))
                            MySol.Points.Add(New WW.Math.Point3D(DrwSol.CorPt3.X, DrwSol.CorPt3.Y, DrwSol.CorPt3.Z))
                            MySol.Points.Add(New WW.Math.Point3D(DrwSol.CorPt4.X, DrwSol.CorPt4.Y, DrwSol.CorPt4.Z))
                            ' 16777215 is &HFFFFFF, which is white in OLE form. It is replaced by
                            ' 254,254,254 with alpha 0 instead of pure white.
                            If DrwSol.Color = 16777215 Then
                                ' Special White Color Treatment
                                MySol.Color = Drawing.Color.FromArgb(0, 254, 254, 254)
                            Else
                                ' Set System Color w/o Special White Color Treatment
                                MySol.Color = System.Drawing.ColorTranslator.FromOle(DrwSol.Color)
                            End If
                            ' Solids and hatches both use the DrwFil flag and the "FILL" layer
                            ' prefix.
                            CheckSetColor(DrwFil, DxfMod, MySol, "FILL")
                            DxfMod.Entities.Add(MySol)
                        End Using
                    Case GenTypeDef.EntTyp.DrwHat
                        ' Draw Hatch
                        If PatFil.Length = 0 Then
                            ' Create Special User Defined Hatch File
                            PatFil = System.IO.Path.GetTempPath & "tempfile.pat"
                            ' The file uses the .pat pattern format: a "*NAME" header, then lines
                            ' of angle, origin x and y, offset x and y, and dash lengths. ANSI31
                            ' is 45° lines spaced 0.125 apart, ANSI37 crosses 45° with 135°, and
                            ' DOTS repeats a dot and a gap along 0°.
                            Using objWriter As New System.IO.StreamWriter(PatFil, False, System.Text.Encoding.Default)
                                objWriter.WriteLine("*ANSI31")
                                objWriter.WriteLine("45, 0,0, 0,.125")
                                objWriter.WriteLine("*ANSI37")
                                objWriter.WriteLine("45, 0,0, 0,.125")
                                objWriter.WriteLine("135, 0,0, 0,.125")
                                objWriter.WriteLine("*DOTS")
                                objWriter.WriteLine("0, 0,0, .03125,.0625, 0,-.0625")
                                objWriter.Close()
                            End Using
                            ' The patterns are registered in the store once per run, so later
                            ' hatches can find them by name.
                            WW.Cad.Model.Entities.DxfPatternStore.Add(WW.Cad.IO.PatternReader.ReadPatterns(PatFil))
                        End If
                        Dim DrwHat As New GenTypeDef.DsHatch
                        PntSiz = objReader.ReadInt16
                        ' ReDim takes the upper bound, so PntSiz points give indices 0 to PntSiz -
                        ' 1.
                        ReDim DrwHat.BndPts(PntSiz - 1)
                        For I As Short = 0 To PntSiz - 1
                            DrwHat.BndPts(I).X = objReader.ReadDouble
                            DrwHat.BndPts(I).Y = objReader.ReadDouble
                        Next
                        DrwHat.HpName = New String(objReader.ReadChars(objReader.ReadInt16))
                        DrwHat.HpScale = objReader.ReadSingle
                        DrwHat.HpAngle = objReader.ReadDouble
                        DrwHat.HpDouble = (objReader.ReadInt16 = 1)
                        DrwHat.Color = objReader.ReadInt32
                        DrwHat.Layer = New String(objReader.ReadChars(objReader.ReadInt16))

                        Using MyHat As New WW.Cad.Model.Entities.DxfHatch
                            Dim Hpath As New WW.Cad.Model.Entities.DxfHatch.BoundaryPath
                            Hpath.Type = WW.Cad.Model.Entities.BoundaryPathType.Outermost
                            MyHat.BoundaryPaths.Add(Hpath)
                            ' One line edge is added for each pair of neighbouring points, running
                            ' from the previous point (PPY) to the current one (PPX).
                            Dim PPY As New WW.Math.Point2D(DrwHat.BndPts(0).X, DrwHat.BndPts(0).Y)
                            For J As Integer = 1 To DrwHat.BndPts.Length - 1
                                Dim PPX As New WW.Math.Point2D(DrwHat.BndPts(J).X, DrwHat.BndPts(J).Y)
                                Hpath.Edges.Add(New WW.Cad.Model.Entities.DxfHatch.BoundaryPath.LineEdge(PPY, PPX))
                                PPY = PPX
                            Next
                            ' ** manually close the boundary paths, otherwise an error will occur
                            Dim PPZ As New WW.Math.Point2D(DrwHat.BndPts(0).X, DrwHat.BndPts(0).Y)
                            ' The closing edge runs from the last point back to the first. For
                            ' example, 4 points give 3 loop edges plus this one, 4 in all. A
                            ' single point gives only this zero-length edge.
                            Hpath.Edges.Add(New WW.Cad.Model.Entities.DxfHatch.BoundaryPath.LineEdge(PPY, PPZ))
                            ' The name must match a pattern in the store, such as ANSI31, ANSI37
                            ' or DOTS from the file written above.
                            MyHat.Pattern = WW.Cad.Model.Entities.DxfPatternStore.GetPatternWithName(DrwHat.HpName)
                            MyHat.Scale = DrwHat.HpScale
                            MyHat.Color = System.Drawing.ColorTranslator.FromOle(DrwHat.Color)
                            CheckSetColor(DrwFil, DxfMod, MyHat, "FILL")
                            DxfMod.Entities.Add(MyHat)
                        End Using
                    Case GenTypeDef.EntTyp.DrwCir
                        ' Draw Circle
                        Dim DrwCir As New GenTypeDef.DsCircle
                        DrwCir.CenPnt.X = objReader.ReadDouble
                        DrwCir.CenPnt.Y = objReader.ReadDouble
                        DrwCir.CenPnt.Z = objReader.ReadDouble
                        DrwCir.Radius = objReader.ReadSingle
                        DrwCir.Color = objReader.ReadInt32
                        DrwCir.Layer = New String(objReader.ReadChars(objReader.ReadInt16))
                        DrwCir.Linetype = New String(objReader.ReadChars(objReader.ReadInt16))
                        DrwCir.Lineweight = objReader.ReadSingle

                        Using MyCir As New WW.Cad.Model.Entities.DxfCircle
                            MyCir.Center = New WW.Math.Point3D(DrwCir.CenPnt.X, DrwCir.CenPnt.Y, DrwCir.CenPnt.Z)
                            MyCir.Radius = DrwCir.Radius
                            ' This uses the same white replacement as solids.
                            If DrwCir.Color = 16777215 Then
                                ' Special White Color Treatment
                                MyCir.Color = Drawing.Color.FromArgb(0, 254, 254, 254)
                            Else
                                ' Set System Color w/o Special White Color Treatment
                                MyCir.Color = System.Drawing.ColorTranslator.FromOle(DrwCir.Color)
                            End If
                            CheckSetColor(BwPatt, DxfMod, MyCir, "LINE")
                            If DrwCir.Linetype.Length > 0 Then MyCir.LineType = DxfMod.LineTypes(DrwCir.Linetype)
                            DxfMod.Entities.Add(MyCir)
                        End Using
                    ' Image record: path, insertion point, width and height in drawing units. The
                    ' layer is always "0".
                    Case GenTypeDef.EntTyp.Image
                        ' Image File
                        Dim DsImg As New GenTypeDef.DsImage
                        DsImg.ImgFil = New String(objReader.ReadChars(objReader.ReadInt16))
                        DsImg.InsPnt.X = objReader.ReadDouble
                        DsImg.InsPnt.Y = objReader.ReadDouble
                        DsImg.InsPnt.Z = objReader.ReadDouble
                        DsImg.Width = objReader.ReadDouble
                        DsImg.Height = objReader.ReadDouble
                        DsImg.Layer = "0"
                        ' Check if DsImg.ImgFil exists in a Dictionary.
                        ' If Not then create a DxfImageDef and add it
                        ' to the DxfModel.Images list and Add Image File Name to the
                        ' Dictionary.
                        ' If it does exist then add the DxfImage with the
                        ' DxfImageDef referencing to the DxfModel.
                        ' Use the Dictionary to generate a Unique Image Number for
                        ' each unique DxfImageDef.

                        DsImg.ImgFil = DsImg.ImgFil.ToUpper()

                        Dim DxfIDef As WW.Cad.Model.Objects.DxfImageDef = Nothing
                        ' The path is upper-cased first, so the same file spelled with different
                        ' case shares one image definition.
                        If Not ImgDic.ContainsKey(DsImg.ImgFil) Then
                            ' Create a new DxfImageDef
                            Using MyBmp As New System.Drawing.Bitmap(DsImg.ImgFil)
                                DxfIDef = New WW.Cad.Model.Objects.DxfImageDef(DxfMod)
                                DxfIDef.Filename = DsImg.ImgFil
                                DxfIDef.ImageIsLoaded = True
                                DxfMod.Images.Add(DxfIDef)
                                ImgDic.Add(DsImg.ImgFil, ImgCnt)
                                ImgCnt += 1
                            End Using
                        Else
                            ' Retrieve existing DxfImageDef
                            Dim Indx As Integer = ImgDic.Item(DsImg.ImgFil)
                            ' The stored number is used as an index into DxfMod.Images. It relies
                            ' on that list being added to only at this point, in step with ImgCnt.
                            DxfIDef = DxfMod.Images.Item(Indx)
                        End If

                        Using DxfImage As New WW.Cad.Model.Entities.DxfImage
                            DxfImage.ImageDef = DxfIDef
                            DxfImage.InsertionPoint = New WW.Math.Point3D(DsImg.InsPnt.X, DsImg.InsPnt.Y, DsImg.InsPnt.Z)
                            DxfImage.ImageDisplayFlags = WW.Cad.Model.Entities.ImageDisplayFlags.ShowImage
                            ' The axis vectors set the size of one pixel in drawing units. For
                            ' example, a width of 50 over a 500-pixel-wide bitmap gives 0.1 per
                            ' pixel.
                            DxfImage.XAxis = New WW.Math.Vector3D(DsImg.Width / DxfIDef.Bitmap.Width, 0, 0)
                            DxfImage.YAxis = New WW.Math.Vector3D(0, DsImg.Height / DxfIDef.Bitmap.Height, 0)
                            DxfImage.SetDefaultBoundaryVertices()
                            DxfMod.Entities.Add(DxfImage)
                        End Using
                        DxfIDef.Dispose()

                    ' This record has the same field layout as the image record, but no layer is
                    ' set. The file is read as a Windows metafile, and only its extents and
                    ' polylines are turned into entities.
                    Case GenTypeDef.EntTyp.MFile
                        Dim DsImg As New GenTypeDef.DsImage
                        DsImg.ImgFil = New String(objReader.ReadChars(objReader.ReadInt16))
                        DsImg.InsPnt.X = objReader.ReadDouble
                        DsImg.InsPnt.Y = objReader.ReadDouble
                        DsImg.InsPnt.Z = objReader.ReadDouble
                        DsImg.Width = objReader.ReadDouble
                        DsImg.Height = objReader.ReadDouble

                        ' Metafile File
                        If System.IO.File.Exists(DsImg.ImgFil) Then ' Check for File Existence

                            WrkLst.Clear() ' Initialise Working List

                            ' Read Wmf File Fields and Place in WrkLst List.
                            Using MyMtf As New System.Drawing.Imaging.Metafile(DsImg.ImgFil)
                                ' The 100×100 bitmap only supplies a Graphics object to enumerate
                                ' against; its size does not affect the extracted coordinates.
                                Using MyBtm As New System.Drawing.Bitmap(100, 100)
                                    Using MyGrp As System.Drawing.Graphics = Drawing.Graphics.FromImage(MyBtm)
                                        Dim callback As New System.Drawing.Graphics.EnumerateMetafileProc(AddressOf MetaFileCallBack)
                                        ' EnumerateMetafile calls MetaFileCallBack once per record
                                        ' before it returns, so WrkLst is complete on the next
                                        ' line.
                                        MyGrp.EnumerateMetafile(MyMtf, New Point(0, 0), callback, IntPtr.Zero)
                                    End Using
                                End Using
                            End Using

                            ' Process data from WrkLst List.

                            If WrkLst.Count > 0 Then
                                ' Process Metafile with Wrk Array
                                Dim SclWid As Double
                                Dim SclHgt As Double
                                ' Entries are processed in order. Each Polyline entry uses the
                                ' scale set by the most recent Extents entry before it, and Text
                                ' entries are ignored.
                                For Each RecDat As String In WrkLst
                                    ' Calculate Scale Factor from Wmf Extents
                                    If RecDat.StartsWith("Extents") Then
                                        ' Substring(8) removes "Extents" and its "¦" separator,
                                        ' which are 8 characters, leaving "X,Y".
                                        Dim ExtAry As New List(Of String)(RecDat.Substring(8).Split(","))
                                        Dim ValX As Double = CDbl(ExtAry(0))
                                        Dim ValY As Double = CDbl(ExtAry(1))
                                        ' The scale maps metafile units to the requested size. For
                                        ' example, extents 1000,500 with width 100 and height 50
                                        ' give 0.1 on both axes.
                                        SclWid = Math.Abs(DsImg.Width / ValX)
                                        SclHgt = Math.Abs(DsImg.Height / ValY)
                                    ElseIf RecDat.StartsWith("Polyline") Then
                                        Using MyPly As New WW.Cad.Model.Entities.DxfLwPolyline
                                            ' Substring(9) removes "Polyline¦", which is 9
                                            ' characters, leaving "x,y" pairs separated by "¦".
                                            Dim TmpLst As New List(Of String)(RecDat.Substring(9).Split("¦"))
                                            Dim XDbl As Double
                                            Dim YDbl As Double
                                            For Each PntXY As String In TmpLst
                                                Dim PntLst As New List(Of String)(PntXY.Split(","))
                                                XDbl = CDbl(PntLst(0)) * SclWid
                                                YDbl = CDbl(PntLst(1)) * SclHgt
                                                ' The Y value is subtracted, because metafile Y
                                                ' grows downward. For example, the point 200,100 at
                                                ' scale 0.1 becomes (InsX + 20, InsY - 10).
                                                MyPly.Vertices.Add(New WW.Math.Point2D(DsImg.InsPnt.X + XDbl, DsImg.InsPnt.Y - YDbl))
                                            Next
                                            CheckSetColor(BwPatt, DxfMod, MyPly, "LINE")
                                            DxfMod.Entities.Add(MyPly)
                                        End Using
                                    End If
                                Next
                            End If
                        End If
                        ' Reference Files for Delete
                        If Not DelLst.Contains(DsImg.ImgFil) Then DelLst.Add(DsImg.ImgFil)
                End Select
            Loop Until ObjTyp = GenTypeDef.EntTyp.DrwEnd
            ' close the reader and end the reading process
            objReader.Close()


            ' add the active VPort to prevent the "Zoom Extents" error
            Try
                ' Any failure while computing bounds or building the viewport is swallowed. The
                ' file is then written without an active viewport.
                Dim BndCal As New WW.Cad.Drawing.BoundsCalculator ' Calculate Viewable Bounds
                BndCal.GetBounds(DxfMod)
                Dim DxfBnd = BndCal.Bounds
                Dim DxfVPt = WW.Cad.Model.Tables.DxfVPort.CreateActiveVPort
                ' ** Make Centre to left of Drawing to avoid Excel Object
                ' ** obscuring Drawing -> 30% of shortest Chord towards the Left
                DxfVPt.Center = New WW.Math.Point2D(DxfBnd.Center.X - (DxfBnd.Delta.X * 0.3), DxfBnd.Center.Y)
                ' Example: bounds X 0 to 100 and Y 0 to 50 give a centre of (50 - 30, 25) = (20,
                ' 25) and a viewport height of 57.5.
                DxfVPt.Height = DxfBnd.Delta.Y * 1.15 ' ensure cushion on top/bottom
                DxfMod.VPorts.Add(DxfVPt)
            Catch ex As Exception
                ' do nothing
            End Try

            ' write model to file
            Dim OutFil As String = My.Application.CommandLineArgs(2)
            Try
                ' The output format follows the extension, case-insensitively: a name ending in
                ' DWG gets the DWG writer, and anything else gets DXF.
                If OutFil.ToUpper.EndsWith("DWG") Then
                    WW.Cad.IO.DwgWriter.Write(OutFil, DxfMod)
                Else
                    WW.Cad.IO.DxfWriter.Write(OutFil, DxfMod)
                End If
            Catch ex As Exception
                ' A write failure only shows this message. The run then carries on to delete the
                ' temporary files and end.
                MsgBox("Error Writing File:" & ControlChars.NewLine &
                       OutFil & ControlChars.NewLine & ControlChars.NewLine &
                       "The file may be opened exclusively by another application.", vbCritical, My.Application.Info.AssemblyName)

            End Try

            ' Delete File List
            If Not System.Diagnostics.Debugger.IsAttached Then ' don't delete files when Visual Studio is attached (by debugger)
                ' The input file, every metafile path named in the stream, and the pattern file
                ' are deleted. Metafile paths are listed even when the file did not exist.
                DelLst.Add(InpFil)
                If PatFil.Length > 0 Then DelLst.Add(PatFil)
                For Each Inx As String In DelLst
                    System.IO.File.Delete(Inx)
                Next
            End If

        End If

        ' close the window
        End

    End Sub

    Private Sub CheckSetColor(ByVal ChkBoo As Boolean,
                              ByRef WrkMod As WW.Cad.Model.DxfModel,
                              ByRef PrcObj As WW.Cad.Model.Entities.DxfEntity,
                              ByVal LayPre As String)

        If ChkBoo Then
            ' Set ByLayer Color
            Dim LayNam As String = LayPre & " " &
                                   PrcObj.Color.R.ToString & "," &
                                   PrcObj.Color.G.ToString & "," &
                                   PrcObj.Color.B.ToString

            ' The layer is created only the first time a prefix and colour pair is seen; later
            ' entities with that pair reuse it.
            If Not WrkMod.Layers.Contains(LayNam) Then ' Create Layer

                WrkMod.Layers.Add(New WW.Cad.Model.Tables.DxfLayer(LayNam))

                ' Set Layer Color

                If PrcObj.Color <> Color.Black Then
                    ' A black entity's new layer keeps the layer's default colour; every other
                    ' colour is copied onto the layer.
                    Using CurLay = WrkMod.Model.GetLayerWithName(LayNam)
                        CurLay.Color = PrcObj.Color
                    End Using
                End If
            End If

            ' This step runs whether the layer was just created or already existed.
            PrcObj.Layer = WrkMod.Layers(LayNam)                    ' Assign Layer to Object
            PrcObj.ColorSource = WW.Cad.Model.AttributeSource.Layer ' Set ByLayer

        End If

    End Sub

    ''' <summary>
    ''' Called once for each metafile record. It turns the recognised WMF records into text entries
    ''' in WrkLst and returns True so enumeration continues.
    ''' </summary>
    Private Function MetaFileCallBack(ByVal RecTyp As System.Drawing.Imaging.EmfPlusRecordType,
                                  ByVal RecFlg As Integer,
                                  ByVal DatSiz As Integer,
                                  ByVal DatPtr As IntPtr,
                                  ByVal callbackData As System.Drawing.Imaging.PlayRecordCallback) As Boolean

        ' Metafile File Call Back Procedure
        Dim CurDat() As Byte = Nothing                  ' Working Current Data Record Array
        ' The unmanaged record parameters are copied into a managed byte array. DatSiz gives the
        ' byte count.
        If DatPtr <> IntPtr.Zero Then                   ' Test for zero content
            ReDim CurDat(0 To DatSiz - 1)               ' Redim Array
            Runtime.InteropServices.Marshal.Copy(DatPtr, CurDat, 0, DatSiz)
        End If

        ' Records with no parameter data are skipped.
        If DatSiz > 0 Then                              ' Test for zero Data Size

#Region "Process Metafile Record Types"
            Select Case RecTyp

                ' WMF stores the extent parameters as Y first, then X, so they are read in that
                ' order and written as "Extents¦X,Y".
                Case Drawing.Imaging.EmfPlusRecordType.WmfSetWindowExt
                    ' Get Extents and Place in WrkLst as first entry
                    Dim ExtY As Short = BitConverter.ToInt16(CurDat, 0)
                    Dim ExtX As Short = BitConverter.ToInt16(CurDat, 2)
                    WrkLst.Add("Extents" & "¦" & ExtX.ToString() & "," & ExtY.ToString)

                ' Layout: an Int16 point count, then that many Int16 X,Y pairs. For example, count
                ' 2 with points 10,20 and 30,40 becomes "Polyline¦10,20¦30,40".
                Case Drawing.Imaging.EmfPlusRecordType.WmfPolyline
                    ' Get Polyline and place in WrkLst List
                    Dim NxtInx As Integer = 0
                    Dim PlyRec As String = "Polyline"           ' Polyline Record
                    Dim CntLns As Short = BitConverter.ToInt16(CurDat, NxtInx)
                    NxtInx += 2
                    For Inx As Short = 1 To CntLns
                        Dim X As Short = BitConverter.ToInt16(CurDat, NxtInx + 0)
                        Dim Y As Short = BitConverter.ToInt16(CurDat, NxtInx + 2)
                        PlyRec = PlyRec & "¦" & X.ToString & "," & Y.ToString
                        NxtInx += 4
                    Next
                    WrkLst.Add(PlyRec)

                ' Polygons use the same layout as polylines and are stored as Polyline entries,
                ' without a closing point added.
                Case Drawing.Imaging.EmfPlusRecordType.WmfPolygon
                    ' Get Polygon and place in WrkLst array as Polyline
                    Dim NxtInx As Integer = 0
                    Dim PlyRec As String = "Polyline"           ' Polyline Record
                    Dim CntLns As Short = BitConverter.ToInt16(CurDat, NxtInx)
                    NxtInx += 2
                    For Inx As Short = 1 To CntLns
                        Dim X As Short = BitConverter.ToInt16(CurDat, NxtInx + 0)
                        Dim Y As Short = BitConverter.ToInt16(CurDat, NxtInx + 2)
                        PlyRec = PlyRec & "¦" & X.ToString & "," & Y.ToString
                        NxtInx += 4
                    Next
                    WrkLst.Add(PlyRec)

                Case Drawing.Imaging.EmfPlusRecordType.WmfPolyPolygon
                    ' Get Polypolgon Data as consecutive List of Polyline Groups
                    ' and place each Polyline into the WrkLst array

                    Dim NxtInx As Integer = 0
                    Dim NodLst As New List(Of Short)
                    ' Layout: a polygon count, then one point count per polygon, then all the
                    ' points one after another. The second loop continues from the NxtInx where
                    ' the count list ended.
                    Dim NodCnt As Short = BitConverter.ToInt16(CurDat, NxtInx)
                    NxtInx += 2
                    For Inx As Short = 1 To NodCnt
                        Dim LnCnt As Short = BitConverter.ToInt16(CurDat, NxtInx)
                        NodLst.Add(LnCnt)
                        NxtInx += 2
                    Next

                    ' Each polygon becomes its own Polyline entry. For example, counts 3 and 4
                    ' take the first 3 pairs for one entry and the next 4 pairs for the next.
                    For Nnx As Short = 1 To NodCnt
                        Dim PlyRec As String = "Polyline"           ' Polyline Record
                        For Inx As Short = 1 To NodLst(Nnx - 1)
                            Dim X As Short = BitConverter.ToInt16(CurDat, NxtInx + 0)
                            Dim Y As Short = BitConverter.ToInt16(CurDat, NxtInx + 2)
                            PlyRec = PlyRec & "¦" & X.ToString & "," & Y.ToString
                            NxtInx += 4
                        Next
                        WrkLst.Add(PlyRec)
                    Next

                Case Drawing.Imaging.EmfPlusRecordType.WmfExtTextOut

                    Dim IniY As Short = BitConverter.ToInt16(CurDat, 0)
                    Dim IniX As Short = BitConverter.ToInt16(CurDat, 2)
                    Dim CntBt As Short = BitConverter.ToInt16(CurDat, 4)
                    Dim RtnAry As Short = BitConverter.ToInt16(CurDat, 6)
                    ' A nonzero options word means an 8-byte rectangle comes before the string, so
                    ' the string starts at byte 16 instead of byte 8.
                    Dim StrBeg As Short = If(RtnAry = 0, 8S, 16S)
                    Dim ASCEnc As New System.Text.ASCIIEncoding()
                    Dim OutStr As String = ASCEnc.GetString(CurDat).Substring(StrBeg, CntBt)
                    ' Only the text's position is added to WrkLst, as "Text¦X,Y".
                    WrkLst.Add("Text" & "¦" & IniX.ToString & "," & IniY.ToString)

            End Select
#End Region

        End If

        ' Returning True asks the enumerator to go on to the next record.
        Return True

    End Function

    ''' <summary>
    ''' All Z values are compared against the second point's Z, and any nonzero difference returns
    ''' False. An array of zero or one point returns True.
    ''' </summary>
    Function PntIsFlat(ByVal PntLst() As GenTypeDef.PointXYZ) As Boolean

        ' Return PntIsFlat as True if All Points in Array are Flat
        ' (At the same Z Value or Elevation)

        Dim CurBol As Boolean = True ' Working Current Boolean
        If PntLst.Length > 1 Then
            Dim CurVal As Double = PntLst(1).Z
            For Inx As Long = 0 To UBound(PntLst)
                If Math.Abs(PntLst(Inx).Z - CurVal) > 0 Then
                    CurBol = False
                    Exit For
                End If
            Next
        End If

        Return CurBol

    End Function

    ''' <summary>
    ''' Example: Math.PI gives 180. The IIf result is converted to Double on return.
    ''' </summary>
    Function Rad2Deg(ByVal PrcVal As Double) As Double

        ' Convert Radians to Degrees
        Return IIf(PrcVal = 0, 0, (PrcVal / Math.PI * 180))

    End Function

End Class
