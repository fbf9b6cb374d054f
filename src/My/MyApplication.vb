Namespace My
    Partial Friend Class MyApplication
        Private Sub AppStart(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            ' Added in Startup, which runs before OnCreateMainForm, so the handler exists before
            ' the main form is built.
            AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveAssemblies
        End Sub

        ''' <summary>
        ''' Matching is on the simple name only, so any version of WW, WW.Cad or WW.License is
        ''' served from the embedded bytes. A name that is loaded already gets that assembly, so each
        ''' library is loaded once. Other names get Nothing.
        ''' </summary>
        Private Function ResolveAssemblies(ByVal sender As Object, ByVal e As System.ResolveEventArgs) As System.Reflection.Assembly
            Dim AsmNam As String

            'Get the name of the requested assembly
            AsmNam = New System.Reflection.AssemblyName(e.Name).Name

            'Hand back a library that is loaded already
            For Each LodAsm As System.Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies
                If LodAsm.GetName.Name = AsmNam Then Return LodAsm
            Next

            'Load the embedded libraries
            Select Case AsmNam
                Case "WW"
                    Return System.Reflection.Assembly.Load(My.Resources.WW)
                Case "WW.Cad"
                    Return System.Reflection.Assembly.Load(My.Resources.WW_Cad)
                Case "WW.License"
                    Return System.Reflection.Assembly.Load(My.Resources.WW_License)
                Case "Excel2DWG.resources"
                    ' This program's own resource lookups return Nothing, so the runtime falls
                    ' back to the neutral resources.
                    Return Nothing
            End Select

            Return Nothing
        End Function
    End Class
End Namespace
