' Stand-in for the WW.Cad library (WW.Cad.Model): the drawing model that Excel2DWG fills, with
' its header, tables, entities and image definitions, kept in memory for DxfWriter.
Imports WW.Cad.Model.Entities
Imports WW.Cad.Model.Objects
Imports WW.Cad.Model.Tables

Namespace Model
    Public Enum DxfVersion
        AC1015
        AC1018
        AC1021
        AC1024
    End Enum

    ''' <summary>
    ''' Where an entity takes its colour from; 0, the default, is the entity's own Color.
    ''' </summary>
    Public Enum AttributeSource
        Layer = 1
    End Enum

    Public Class DxfHeader
        Public Property LineTypeScale As Double = 1
    End Class

    Public Class DxfModel
        Public ReadOnly Property Version As DxfVersion
        Public ReadOnly Property Header As New DxfHeader
        Public ReadOnly Property VPorts As New DxfTable(Of DxfVPort)
        Public ReadOnly Property LineTypes As New DxfTable(Of DxfLineType)
        Public ReadOnly Property Layers As New DxfTable(Of DxfLayer)
        Public ReadOnly Property TextStyles As New DxfTable(Of DxfTextStyle)
        Public ReadOnly Property Entities As New List(Of DxfEntity)
        Public ReadOnly Property Images As New List(Of DxfImageDef)

        Public Sub New(ByVal Version As DxfVersion)
            Me.Version = Version
            Layers.Add(New DxfLayer("0"))
            TextStyles.Add(New DxfTextStyle("Standard"))
        End Sub

        ''' <summary>
        ''' The model space; its layers are the model's own.
        ''' </summary>
        Public ReadOnly Property Model As DxfModel
            Get
                Return Me
            End Get
        End Property

        Public Function GetLayerWithName(ByVal Name As String) As DxfLayer
            Return Layers(Name)
        End Function
    End Class

    ''' <summary>
    ''' A symbol table: records looked up by name, ignoring case as CAD names do. A name it
    ''' doesn't hold gives Nothing.
    ''' </summary>
    Public Class DxfTable(Of T As DxfTableRecord)
        Inherits System.Collections.ObjectModel.KeyedCollection(Of String, T)

        Public Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub

        Default Public Shadows ReadOnly Property Item(ByVal Name As String) As T
            Get
                If Contains(Name) Then Return MyBase.Item(Name)
                Return Nothing
            End Get
        End Property

        Protected Overrides Function GetKeyForItem(ByVal Rec As T) As String
            Return Rec.Name
        End Function
    End Class
End Namespace
