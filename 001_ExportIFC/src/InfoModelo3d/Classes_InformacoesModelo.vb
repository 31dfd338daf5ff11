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
        Public Property VetorX
        Public Property VetorY
        Public Property VetorZ
    End Class

    ''' <summary>
    ''' R, G and B hold text from convertRGB, a 0 to 1 fraction with three decimals: 80 becomes
    ''' "0.314".
    ''' </summary>
    Public Class CorObjeto
        Public Property R As String
        Public Property G As String
        Public Property B As String
        Public Property NomeCor As String
        Public Property Opacidade As String
    End Class

End Namespace
