' Holds the properties read for each occurrence of the selected assembly. One Class_PropOcorrencia
' identifies an occurrence by UnicID, file and names, and lists its ClassePropriedadeArquivos
' entries, each giving a value, category, default and changed property names, and unit type.
Imports Export_IFC.Main

Namespace PropriedadeArquivos

    ''' <summary>
    ''' Classe PropOcorrência - informações sobre as propriedades das ocorrencias do Iam selecionado
    ''' </summary>
    Public Class Class_PropOcorrencia
        Public Property UnicID As String
        Public Property FullFileName As String
        Public Property DisplayName As String
        Public Property NomeOcorrencia As String
        ''' <summary>
        ''' Starts as an empty list for each instance.
        ''' </summary>
        Public Property ClasseProp As New List(Of ClassePropriedadeArquivos)()
    End Class

    Public Class ClassePropriedadeArquivos
        Public Property Valor As String
        Public Property Categoria As String
        Public Property PropriedadeDefaut As String
        Public Property PropriedadeAlterada As String
        Public Property TipoPropriedade As tiposUnidadesEnum
    End Class

End Namespace
