Imports Newtonsoft.Json
''' <summary>
''' Keeps every location field, latitude and longitude included, as a plain string.
''' </summary>
Public Class LocalizacaoInfo
    Public Property IP As String
    Public Property Pais As String
    Public Property Estado As String
    Public Property Cidade As String
    Public Property Latitude As String
    Public Property Longitude As String
    Public Property Erro As String
End Class
Public Class InventorApp
    Public Property Versao As String
End Class
Public Class Empresa
    Public Property NomeEmpresa As String
    Public Property ID As String
End Class
''' <summary>
''' Explicit numbers fix each kind's stored value; RegistrarUsuario assigns Trial and
''' AdicionarEmpresaUsuario assigns Company.
''' </summary>
Public Enum TipoLicencaEnum
    Trial = 0
    Standalone = 1
    Company = 2
End Enum
