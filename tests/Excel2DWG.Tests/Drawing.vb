''' <summary>
''' A drawing stream as a spreadsheet exports it, written into a folder of its own beside a copy
''' of the built Excel2DWG.exe alone (no WW library next to it), and the DXF groups of what the
''' program writes from it.
''' </summary>
Public Class Drawing
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath, Path.GetRandomFileName)
    Public ReadOnly StreamFile As String = Path.Combine(Folder, "stream.bin")
    Private ReadOnly Buffer As New MemoryStream
    Private ReadOnly Writer As New BinaryWriter(Buffer)

    ''' <summary>
    ''' The three flags at the stream's start: fill, black-and-white pattern, text colour.
    ''' </summary>
    Public Sub New(ByVal DrwFil As Boolean, ByVal BwPatt As Boolean, ByVal ChkCol As Boolean)
        Directory.CreateDirectory(Folder)
        File.Copy(GetType(Excel2DWG.DwgCreate).Assembly.Location, Path.Combine(Folder, "Excel2DWG.exe"))
        Add(CShort(-CInt(DrwFil)), CShort(-CInt(BwPatt)), CShort(-CInt(ChkCol)))
    End Sub

    ''' <summary>
    ''' Writes each value in its binary form; a string as an Int16 length and its characters.
    ''' </summary>
    Public Sub Add(ByVal ParamArray Values() As Object)
        For Each Value As Object In Values
            If TypeOf Value Is String Then
                Writer.Write(CShort(Value.Length))
                Writer.Write(CStr(Value).ToCharArray)
            Else
                Writer.Write(Value)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs the program to its end (within a minute) and gives its exit code.
    ''' </summary>
    Public Function Run(ByVal ParamArray Args() As String) As Integer
        Using Prc As Process = Start(Args)
            If Not Prc.WaitForExit(60000) Then
                Prc.Kill()
                Assert.Fail("Excel2DWG.exe did not end")
            End If
            Return Prc.ExitCode
        End Using
    End Function

    ''' <summary>
    ''' Ends the stream and starts the program in Folder, with the temp folder there too.
    ''' </summary>
    Public Function Start(ByVal ParamArray Args() As String) As Process
        Add(0S)
        File.WriteAllBytes(StreamFile, Buffer.ToArray)
        Dim Info As New ProcessStartInfo("mono", "Excel2DWG.exe " & String.Join(" ", Args)) With {.WorkingDirectory = Folder, .UseShellExecute = False}
        Info.EnvironmentVariables("TMPDIR") = Folder
        Return Process.Start(Info)
    End Function

    ''' <summary>
    ''' Each object of the type, from its 0 group to the next, as its groups by code.
    ''' </summary>
    Public Shared Function Objects(ByVal Dxf As String, ByVal DxfTyp As String) As List(Of ILookup(Of Integer, String))
        Dim Lines As String() = Dxf.Split({vbCrLf, vbLf}, StringSplitOptions.None)
        Dim Found As New List(Of ILookup(Of Integer, String))
        Dim Groups As List(Of KeyValuePair(Of Integer, String)) = Nothing
        For Inx As Integer = 0 To Lines.Length - 2 Step 2
            Dim Code As Integer = CInt(Lines(Inx))
            If Code = 0 Then
                If Groups IsNot Nothing Then Found.Add(Groups.ToLookup(Function(Grp) Grp.Key, Function(Grp) Grp.Value))
                Groups = If(Lines(Inx + 1) = DxfTyp, New List(Of KeyValuePair(Of Integer, String)), Nothing)
            ElseIf Groups IsNot Nothing Then
                Groups.Add(New KeyValuePair(Of Integer, String)(Code, Lines(Inx + 1)))
            End If
        Next
        Return Found
    End Function

    ''' <summary>
    ''' The values of the codes as numbers, code after code.
    ''' </summary>
    Public Shared Function Nums(ByVal Obj As ILookup(Of Integer, String), ByVal ParamArray Codes() As Integer) As Double()
        Return Codes.SelectMany(Function(Code) Obj(Code)).Select(Function(Val) Double.Parse(Val, CultureInfo.InvariantCulture)).ToArray
    End Function
End Class
