Namespace My.Resources

    ''' <summary>
    ''' The embedded WW libraries (My/Resources.resx), served by ResolveAssemblies.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("Excel2DWG.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property WW() As Byte()
            Get
                Return CType(ResourceManager.GetObject("WW"), Byte())
            End Get
        End Property

        Friend ReadOnly Property WW_Cad() As Byte()
            Get
                Return CType(ResourceManager.GetObject("WW_Cad"), Byte())
            End Get
        End Property

        Friend ReadOnly Property WW_License() As Byte()
            Get
                Return CType(ResourceManager.GetObject("WW_License"), Byte())
            End Get
        End Property
    End Module
End Namespace
