' Stand-in for Inventor's documents, occurrences, properties and geometry (see Application.vb):
' plain data in properties, set by whoever builds the model; the host's own look-ups, facets and
' matrix arithmetic are done for real.

Public Enum DocumentTypeEnum
    kPartDocumentObject = 12290
    kAssemblyDocumentObject = 12291
End Enum

Public Enum ObjectTypeEnum
    kPartComponentDefinitionObject
    kAssemblyComponentDefinitionObject
    kVirtualComponentDefinitionObject
End Enum

Public Enum BOMStructureEnum
    kDefaultBOMStructure
    kPhantomBOMStructure
End Enum

Public Enum AppearanceSourceTypeEnum
    kOverrideAppearance = 100609
End Enum

Public Class Document
    Public Property DisplayName As String
    Public Property FullFileName As String
    Public Property PropertySets As New PropertySets
    Public Property ComponentDefinition As ComponentDefinition
    Public Property DocumentSubType As New DocumentSubType
    Public Property AllReferencedDocuments As New DocumentsEnumerator

    Public ReadOnly Property InventorDocument As Document
        Get
            Return Me
        End Get
    End Property
End Class

Public Class AssemblyDocument
    Inherits Document
End Class

Public Class PartDocument
    Inherits Document
    Public Property ActiveMaterial As Asset
    Public Property ActiveAppearance As Asset
End Class

Public Class DocumentSubType
    Public Property DocumentSubTypeID As String
End Class

Public Class DocumentsEnumerator
    Inherits ColecaoInventor(Of Document)
End Class

Public Class DocumentDescriptor
    Public Property ReferenceMissing As Boolean
End Class

Public Class ComponentDefinition
    Public Property Type As ObjectTypeEnum
    Public Property Document As Object
    Public Property DisplayName As String
    Public Property PropertySets As PropertySets
    Public Property Occurrences As New ComponentOccurrences
    Public Property MassProperties As New MassProperties
    Public Property UserCoordinateSystems As New UserCoordinateSystems
    Public Property SurfaceBodies As New SurfaceBodies
    Public Property WorkSurfaces As New ColecaoInventor(Of WorkSurface)
End Class

Public Class SheetMetalComponentDefinition
    Inherits ComponentDefinition
    Public Property Thickness As New Parameter
End Class

Public Class MassProperties
    Public Property Mass As Double
End Class

Public Class Parameter
    Public Property Value As Double
End Class

Public Class ComponentOccurrences
    Inherits ColecaoInventor(Of ComponentOccurrence)

    ''' <summary>Every occurrence at any depth below these whose definition is Doc.</summary>
    Public Function AllReferencedOccurrences(Doc As Document) As ComponentOccurrencesEnumerator
        Dim Resultado As New ComponentOccurrencesEnumerator
        For Each Occ In Lista
            If Occ.Definition IsNot Nothing AndAlso Occ.Definition.Document Is Doc Then Resultado.Lista.Add(Occ)
            Resultado.Lista.AddRange(Occ.SubOccurrences.AllReferencedOccurrences(Doc))
        Next
        Return Resultado
    End Function
End Class

Public Class ComponentOccurrencesEnumerator
    Inherits ColecaoInventor(Of ComponentOccurrence)
End Class

Public Class ComponentOccurrence
    Public Property Name As String
    Public Property _DisplayName As String
    Public Property Definition As ComponentDefinition
    Public Property DefinitionDocumentType As DocumentTypeEnum
    Public Property ReferencedDocumentDescriptor As New DocumentDescriptor
    Public Property Suppressed As Boolean
    Public Property Reference As Boolean
    Public Property Visible As Boolean = True
    Public Property IsSubstituteOccurrence As Boolean
    Public Property BOMStructure As BOMStructureEnum
    Public Property SubOccurrences As New ComponentOccurrences
    Public Property ParentOccurrence As ComponentOccurrence
    Public Property Transformation As New Matrix
    Public Property AppearanceSourceType As AppearanceSourceTypeEnum
    Public Property Appearance As Asset
    Public Property SurfaceBodies As New SurfaceBodies
End Class

Public Class PropertySets
    Inherits ColecaoInventor(Of PropertySet)

    Default Public Overloads ReadOnly Property Item(Name As String) As PropertySet
        Get
            ' A set name that is not found gives Nothing in this stub, unlike Inventor, which
            ' throws.
            Return Lista.Find(Function(p) p.Name = Name)
        End Get
    End Property
End Class

Public Class PropertySet
    Inherits ColecaoInventor(Of [Property])
    Public Property Name As String

    Default Public Overloads ReadOnly Property Item(Name As String) As [Property]
        Get
            ' A property name that is not found gives Nothing in this stub, unlike Inventor, which
            ' throws.
            Return Lista.Find(Function(p) p.Name = Name)
        End Get
    End Property
End Class

Public Class [Property]
    Public Property Name As String
    Public Property DisplayName As String
    Public Property Value As Object
End Class

''' <summary>An appearance or material: its values by 1-based index or by name.</summary>
Public Class Asset
    Inherits ColecaoInventor(Of AssetValue)
    Public Property DisplayName As String
    Public Property CategoryName As String
    Public Property Category As Object

    Default Public Overloads ReadOnly Property Item(Name As String) As AssetValue
        Get
            ' A value name that is not found gives Nothing in this stub, unlike Inventor, which
            ' throws.
            Return Lista.Find(Function(v) v.Name = Name)
        End Get
    End Property
End Class

Public Class AssetValue
    Public Property Name As String
    Public Property DisplayName As String
    Public Property Value As Object
End Class

Public Class UserCoordinateSystems
    Inherits ColecaoInventor(Of UserCoordinateSystem)

    Default Public Overloads ReadOnly Property Item(Name As String) As UserCoordinateSystem
        Get
            ' A coordinate system name that is not found gives Nothing in this stub, unlike
            ' Inventor, which throws.
            Return Lista.Find(Function(u) u.Name = Name)
        End Get
    End Property
End Class

Public Class UserCoordinateSystem
    Public Property Name As String
    Public Property Origin As New WorkPoint
    Public Property XAngle As New Parameter
    Public Property YAngle As New Parameter
    Public Property ZAngle As New Parameter
    Public Property YAxis As New WorkAxis
    Public Property Transformation As New Matrix
End Class

Public Class WorkPoint
    Public Property Point As New Point
End Class

Public Class WorkAxis
    Public Property Line As New Line
End Class

Public Class Line
    Public Property Direction As New Vector
End Class

Public Class WorkSurface
    Public Property SurfaceBodies As New SurfaceBodies
End Class

Public Class SurfaceBodies
    Inherits ColecaoInventor(Of SurfaceBody)
End Class

''' <summary>A body as the triangles of its faces: flat x, y, z vertex coordinates in centimetres
''' and 1-based vertex indices, three a triangle.</summary>
Public Class SurfaceBody
    Public Property Name As String
    Public Property Visible As Boolean = True
    Public Property Vertices As Double() = {}
    Public Property Triangles As Integer() = {}

    ''' <summary>
    ''' This stub ignores Tolerance and hands back the stored triangles as they are, with empty
    ''' normal and texture arrays. Inventor instead facets the body to the tolerance and fills in
    ''' the normals.
    ''' </summary>
    Public Sub CalculateFacetsAndTextureMap(Tolerance As Double, ByRef VertexCount As Integer, ByRef FacetCount As Integer,
                                            ByRef VertexCoordinates As Double(), ByRef NormalVectors As Double(),
                                            ByRef VertexIndices As Integer(), ByRef TextureCoordinates As Double())
        VertexCount = Vertices.Length \ 3
        FacetCount = Triangles.Length \ 3
        VertexCoordinates = CType(Vertices.Clone(), Double())
        VertexIndices = CType(Triangles.Clone(), Integer())
        NormalVectors = New Double(-1) {}
        TextureCoordinates = New Double(-1) {}
    End Sub
End Class

Public Class VertexProxy
    Public Property Point As Point
End Class

Public Class EdgeProxy
    Public Property Geometry As Object
End Class
