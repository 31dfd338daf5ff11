''' <summary>
''' The licence of this machine, as the ribbon buttons ask for it: the user's record, or a new
''' trial where the machine has none, and the published version info.
''' </summary>
Public Class Class_Server
    Public Property UsuarioAtivo As Class_LicencaSP
    Public Property Info As Class_Info

    Sub New(versao As String, InvApp As InventorApp)
        Dim Servidor As New Servicos
        UsuarioAtivo = Servidor.ColetaUsuarioAsync()
        If UsuarioAtivo Is Nothing Then UsuarioAtivo = Servidor.RegistrarUsuario(versao, InvApp)
        Info = Servidor.ColetarInfo()
    End Sub
End Class
