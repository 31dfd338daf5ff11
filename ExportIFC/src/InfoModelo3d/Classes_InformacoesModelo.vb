' Data records for the 3D export. Occurrences form a tree: each node links up through
' ParentOccurrence and down through SubOcorrencias, and carries material, origin and mesh
' geometry. Colours are kept in the 0–1 string form that convertRGB produces.
Namespace InfoModelo3d

    Public Class MaterialModelo3D
        Public Property NomeMaterial As String
        Public Property NomeAparencia As String
        Public Property NomeCategoria As String
        Public Property Espessura As String
    End Class

    Public Class OrigemModelo
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double
        ''' <summary>
        ''' Declared without a type, so these three are Object and accept any value.
        ''' </summary>
        Public Property VetorX
        Public Property VetorY
        Public Property VetorZ
    End Class

    ''' <summary>
    ''' Filled by ReadColorObject, which gives channels as strings such as "0.471".
    ''' </summary>
    Public Class CorObjeto
        Public Property R As String
        Public Property G As String
        Public Property B As String
        Public Property NomeCor As String
        Public Property Opacidade As String
    End Class

    ''' <summary>
    ''' One node of the occurrence tree that Main reads from the assembly and Metodos writes.
    ''' </summary>
    Public Class ClasseOcorrencia
        Public Property Name As String
        Public Property DisplayName As String
        Public Property UnicID As String
        Public Property TipoDocumento As Inventor.DocumentTypeEnum
        Public Property IsSubstitute As Boolean
        Public Property ParentOccurrence As ClasseOcorrencia
        Public Property InfoMaterial As MaterialModelo3D
        Public Property Geometria As ClasseModelo3D
        Public Property Origem As OrigemModelo
        ''' <summary>
        ''' Each node starts with an empty list, so children can be added without a null check.
        ''' </summary>
        Public Property SubOcorrencias As New List(Of ClasseOcorrencia)
    End Class

    Public Class ClasseModelo3D
        Public Property ActiveOccurencce As Inventor.ComponentOccurrence
        Public Property UnicID As String
        Public Property FullFileName As String
        Public Property ListSolids As List(Of Solids3d)
    End Class

    ''' <summary>
    ''' One body as triangles: flat x, y, z coordinates in centimetres and 1-based vertex indices.
    ''' </summary>
    Public Class Solids3d
        Public Property DisplayName As String
        ''' <summary>
        ''' Holds three entries per vertex, so a 1-based index i points to entries 3(i−1) through
        ''' 3(i−1)+2.
        ''' </summary>
        Public Property Coordenadas As List(Of Double)
        Public Property Indices As List(Of Integer)
        Public Property CorModelo As CorObjeto
    End Class

End Namespace
