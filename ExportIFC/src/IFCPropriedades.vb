''' <summary>
''' Pairs an identifier string with a display name.
''' </summary>
Public Class IFCPropriedades
    Public Property ID As String
    Public Property DisplayName As String
End Class
