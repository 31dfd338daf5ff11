''' <summary>
''' A machine's licence record in the users' database, under Usuarios/{MAC address}.
''' </summary>
Public Class Class_LicencaSP
    Public Property ID As String
    Public Property TipoLicenca As TipoLicencaEnum
    Public Property LicencaAtiva As Boolean
    Public Property DataInstalacao As Date
    Public Property DataExpira As Date
    Public Property DataUltimoAcesso As Date
    Public Property UsuarioMaquina As String
    Public Property Dominio As String
    Public Property NumeroMAC As String
    Public Property EmailContato As String
    Public Property Versao As String
    Public Property Empresa As Empresa
    Public Property InventorApp As InventorApp
End Class

''' <summary>
''' A company's licence in the companies' database, under Empresas/{NomeEmpresa}; ID is its access key.
''' </summary>
Public Class Class_LicencaMP
    Public Property ID As String
    Public Property NomeEmpresa As String
    Public Property LicencaAtiva As Boolean
    Public Property DataInstalacao As Date
    Public Property DataExpira As Date
End Class

''' <summary>
''' The published version of the add-in, under Info, as "major.minor.build".
''' </summary>
Public Class Class_Info
    Public Property Versao As String
End Class
