' Plain data holders for an assembly's export placement: a named transform pairing a translation
' and rotation with a numeric local origin.
Imports Inventor

Namespace Transform
Public Class TransformAssembly
    Public Property Name As String
    Public Property Trans As Translation
    Public Property Origin As Origin
End Class

Public Class Translation
    ''' <summary>
    ''' Coordinates are kept as text, unlike Origin's Double values, so callers format and parse
    ''' them.
    ''' </summary>
    Public Property X As String
    Public Property Y As String
    Public Property Z As String
    Public Property EixoX As Vector
    Public Property EixoY As Vector
    Public Property EixoZ As Vector
    Public Property EixoRotacao As String
    Public Property AngRotacao As String
End Class
''' <summary>
''' The local origin of the export, in millimetres.
''' </summary>
Public Class Origin
    Public Property X As Double
    Public Property Y As Double
    Public Property Z As Double
End Class
End Namespace
