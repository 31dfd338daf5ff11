''' <summary>
''' Holds shared state: a string list, a PainelCustom and a ClasseProgresso.
''' </summary>
Module VariaveisGerais

    Public geral_listaPropCustom As List(Of String)
    Public geral_PainelCustom As PainelCustom
    Public geral_ClasseProgresso As ClasseProgresso


End Module
