' Declares three plain string-only data holders, each pairing an identifier or name with a display
' name, value or index.
Namespace ProcuraValores
Public Class ClasseModelos
    Public Property ID As String
    Public Property DisplayName As String
End Class

Public Class ProcuraCor
    Public Property NomeCor As String
    Public Property Valor As String
End Class

Public Class ClassePropriedades
    Public Property ID As String
    Public Property Index As String
End Class
End Namespace
