' Stand-in for the WW.Cad library (WW.Cad.IO): DxfWriter writes a model as an ASCII DXF file;
' DwgWriter does not rebuild DWG's binary encoding and writes the same DXF text; PatternReader
' reads the hatch patterns of a .pat file.
Imports WW.Cad.Model
Imports WW.Cad.Model.Entities
Imports WW.Cad.Model.Tables
Imports WW.Math

Namespace IO
    ''' <summary>
    ''' The groups of a DXF file as they are written, and the handles given out so far.
    ''' </summary>
    Friend Class DxfOut
        Friend ReadOnly Text As New System.IO.StringWriter(CultureInfo.InvariantCulture)
        Private ReadOnly HndDic As New Dictionary(Of Object, String)

        ''' <summary>
        ''' Writes pairs of group code and value. A point or vector takes three codes (code,
        ''' code + 10, code + 20), a 2D point two; an enumeration is written as its number.
        ''' </summary>
        Friend Sub Write(ByVal ParamArray Pairs() As Object)
            For Inx As Integer = 0 To Pairs.Length - 1 Step 2
                Dim Code As Integer = Pairs(Inx)
                Dim Value As Object = Pairs(Inx + 1)
                Dim Coords As Double() = Nothing
                If TypeOf Value Is Point3D OrElse TypeOf Value Is Vector3D Then
                    Coords = {Value.X, Value.Y, Value.Z}
                ElseIf TypeOf Value Is Point2D Then
                    Coords = {Value.X, Value.Y}
                ElseIf TypeOf Value Is [Enum] Then
                    Value = CInt(Value)
                End If
                If Coords Is Nothing Then
                    Text.WriteLine(Code.ToString.PadLeft(3))
                    Text.WriteLine(Convert.ToString(Value, CultureInfo.InvariantCulture))
                Else
                    For Cnx As Integer = 0 To Coords.Length - 1
                        Write(Code + 10 * Cnx, Coords(Cnx))
                    Next
                End If
            Next
        End Sub

        ''' <summary>
        ''' The object's handle (hexadecimal), the same each time it is asked for.
        ''' </summary>
        Friend Function Handle(ByVal Obj As Object) As String
            If Not HndDic.ContainsKey(Obj) Then HndDic.Add(Obj, (HndDic.Count + 1).ToString("X"))
            Return HndDic(Obj)
        End Function

        Friend Sub Table(Of T As DxfTableRecord)(ByVal Name As String, ByVal Records As DxfTable(Of T))
            Write(0, "TABLE", 2, Name, 5, Handle(Records), 100, "AcDbSymbolTable", 70, Records.Count)
            For Each Rec As T In Records
                Rec.WriteDxf(Me)
            Next
            Write(0, "ENDTAB")
        End Sub
    End Class

    Public NotInheritable Class DxfWriter
        ''' <summary>
        ''' Writes HEADER, TABLES, ENTITIES and OBJECTS (the image definitions under the root
        ''' dictionary's ACAD_IMAGE_DICT).
        ''' </summary>
        Public Shared Sub Write(ByVal FileName As String, ByVal Model As DxfModel)
            Dim Out As New DxfOut
            Out.Write(0, "SECTION", 2, "TABLES")
            Out.Table("VPORT", Model.VPorts)
            Out.Table("LTYPE", Model.LineTypes)
            Out.Table("LAYER", Model.Layers)
            Out.Table("STYLE", Model.TextStyles)
            Out.Write(0, "ENDSEC", 0, "SECTION", 2, "ENTITIES")
            For Each Ent As DxfEntity In Model.Entities
                Ent.WriteDxf(Out)
            Next
            Out.Write(0, "ENDSEC", 0, "SECTION", 2, "OBJECTS")
            Out.Write(0, "DICTIONARY", 5, Out.Handle(Model), 100, "AcDbDictionary", 281, 1, 3, "ACAD_IMAGE_DICT", 350, Out.Handle(Model.Images))
            Out.Write(0, "DICTIONARY", 5, Out.Handle(Model.Images), 330, Out.Handle(Model), 100, "AcDbDictionary", 281, 1)
            For Each Def In Model.Images
                Out.Write(3, System.IO.Path.GetFileNameWithoutExtension(Def.Filename), 350, Out.Handle(Def))
            Next
            For Each Def In Model.Images
                Def.WriteDxf(Out)
            Next
            Out.Write(0, "ENDSEC", 0, "EOF")

            ' The header comes first but names the next free handle, so it is written last.
            Dim Head As New DxfOut
            Head.Write(0, "SECTION", 2, "HEADER", 9, "$ACADVER", 1, Model.Version.ToString, 9, "$HANDSEED", 5, Out.Handle(Head))
            Head.Write(9, "$LTSCALE", 40, Model.Header.LineTypeScale, 0, "ENDSEC")
            System.IO.File.WriteAllText(FileName, Head.Text.ToString & Out.Text.ToString)
        End Sub
    End Class

    ''' <summary>
    ''' DWG's binary encoding is not rebuilt here: the drawing is written as DxfWriter writes it.
    ''' </summary>
    Public NotInheritable Class DwgWriter
        Public Shared Sub Write(ByVal FileName As String, ByVal Model As DxfModel)
            DxfWriter.Write(FileName, Model)
        End Sub
    End Class

    Public NotInheritable Class PatternReader
        ''' <summary>
        ''' Reads "*NAME[, description]" headers, each followed by lines of comma-separated numbers
        ''' (angle, origin x and y, offset along and across, dash lengths). Blank lines and lines
        ''' starting with ";" are skipped.
        ''' </summary>
        Public Shared Function ReadPatterns(ByVal FileName As String) As List(Of DxfPattern)
            Dim PatLst As New List(Of DxfPattern)
            For Each RawLin As String In System.IO.File.ReadAllLines(FileName)
                Dim PatLin As String = RawLin.Trim
                If PatLin.StartsWith("*") Then
                    PatLst.Add(New DxfPattern(PatLin.Substring(1).Split(","c)(0).Trim))
                ElseIf PatLin.Length > 0 AndAlso Not PatLin.StartsWith(";") Then
                    PatLst.Last.Lines.Add(PatLin.Split(","c).Select(Function(Num) Double.Parse(Num, CultureInfo.InvariantCulture)).ToArray)
                End If
            Next
            Return PatLst
        End Function
    End Class
End Namespace
