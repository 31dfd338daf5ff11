' Shares process-wide export state through module properties, including inclusion flags, a scale
' factor, the Inventor application and the export configuration. Each property starts at its
' type's default until some caller assigns it.
Imports System.Numerics

Module ModuleGeral
' variavel global com o tipo de exportacao
    Public Property ConversionType As String
    Public Property IncluirOcorrenciaInvisivel As Boolean
    Public Property IncluirOcorrenciaReferencia As Boolean
    Public Property IncluirOcorrenciaFantasma As Boolean
    Public Property IncluirSurface As Boolean
    Public Property SurfaceSolid As Boolean
    Public Property IncluirMaterial As Boolean
    Public Property Fator As Double
    Public Property ThisApplication As Inventor.Application
    Public Property ClassConfig As ClassConfigExport
End Module
