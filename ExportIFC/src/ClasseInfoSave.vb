''' <summary>
''' Holds one set of IFC export settings as plain properties. These cover project, site, building
''' and storey names and descriptions, standard name-value properties, custom name-type properties,
''' a transform, an assembly origin with a filter, inclusion flags, tolerance, conversion type and
''' resolution. Coordinates and rotations are stored as strings, so any numeric parsing happens
''' wherever the values are read. The nested types only group related strings and carry no
''' behaviour. The two lists and the two nested objects stay Nothing until a caller assigns them.
''' </summary>
Public Class ClasseInfoSave
    Public Property IFCFormat As String
    Public Property IFCProject As String
    Public Property IFCProjectDescription As String
    Public Property IFCSite As String
    Public Property IFCSiteDescription As String
    Public Property IFCBuilding As String
    Public Property IFCBuildingDescrption As String
    Public Property IFCBuildingStorey As String
    Public Property IFCBuildingStoreyDescrption As String
    Public Property IFCTabName As String
    Public Property IFCPropertiesStandard As List(Of IFCPropStandard)
    Public Property IFCPropertiesCustom As List(Of IFCPropCustom)
    Public Property IFCTransform As IFCTrans
    Public Property IFCAssemblyOrigem As IFCOrigem
    Public Property IncludePhanton As Boolean
    Public Property IncludeReference As Boolean
    Public Property IncludeHiden As Boolean
    Public Property IncludeSurface As Boolean
    Public Property IncludeMaterialLayer As Boolean
    Public Property IncludeBuildingStorey As Boolean
    Public Property Tolerance As Double
    Public Property ConversionType As String
    Public Property Resolution As String

    Public Class IFCPropStandard
        Public Property Name As String
        Public Property Value As String
    End Class

    Public Class IFCPropCustom
        Public Property Name As String
        Public Property Type As String
    End Class

    Public Class IFCTrans
        Public Property X As String
        Public Property Y As String
        Public Property Z As String
        Public Property RotAxis As String
        Public Property RotValue As String
    End Class

    Public Class IFCOrigem
        Public Property Filter As String
        Public Property X As String
        Public Property Y As String
        Public Property Z As String
    End Class
End Class
