''' <summary>
''' Reads and writes license records through two clients: one record per machine under
''' "Usuarios/&lt;MAC&gt;" via ClasseSP, and company records under "Empresas/&lt;name&gt;" via
''' ClasseMP. RegistrarUsuario writes a trial record and ColetaUsuarioAsync reads it back.
''' AdicionarEmpresaUsuario overwrites that record with a Company license built from a company
''' record such as one returned by ColetarEmpresaAsync. Write methods report failure through False
''' or Nothing, while the single-record reads let exceptions propagate.
''' </summary>
Public Class Servicos
    Private ClasseSP As New Class_ClienteSP
    Private ClasseMP As New Class_ClienteMP
    ''' <summary>
    ''' Computed once per instance from the MAC address, so every per-machine read and write of this
    ''' instance hits the same node and each write replaces the previous record.
    ''' </summary>
    Private NoPrincipal As String = String.Format("Usuarios/{0}", Funcoes.getMacAddress())
    Private NoInfo As String = "Info"
    Sub CriarEmpresa(ClasseEmpresa As ExportIFC_Server.Class_LicencaMP)
        ' Only these five fields are copied before writing, and the node is named after
        ' NomeEmpresa, so a company with a repeated name overwrites the earlier one.
        Dim funfou As New ExportIFC_Server.Class_LicencaMP With {.NomeEmpresa = ClasseEmpresa.NomeEmpresa, .DataExpira = ClasseEmpresa.DataExpira, .DataInstalacao = ClasseEmpresa.DataInstalacao, .ID = ClasseEmpresa.ID, .LicencaAtiva = ClasseEmpresa.LicencaAtiva}
        ClasseMP.Cliente.Set(String.Format("Empresas/{0}", ClasseEmpresa.NomeEmpresa), funfou)
    End Sub
    Function ColetarEmpresaAsync(NomeEmpresa As String) As ExportIFC_Server.Class_LicencaMP
        Dim res = ClasseMP.Cliente.Get("Empresas/" + NomeEmpresa)
        Dim classeEM As New Class_LicencaMP
        classeEM = res.ResultAs(Of Class_LicencaMP)()
        Return classeEM
    End Function

    Function AdicionarEmpresaUsuario(LicencaUsuario As Class_LicencaSP, LicencaEmpresa As Class_LicencaMP, EmailUsuario As String) As Boolean
        Try
            ' Dates and the active flag come from the company, ID, UsuarioMaquina and Versao are
            ' kept from the user license, and domain and MAC come from this machine.
            Dim clasLic As New Class_LicencaSP With {.DataExpira = LicencaEmpresa.DataExpira, .DataInstalacao = LicencaEmpresa.DataInstalacao, .DataUltimoAcesso = Now, .Dominio = Environment.UserDomainName, .EmailContato = EmailUsuario, .Empresa = New Empresa With {.ID = LicencaEmpresa.ID, .NomeEmpresa = LicencaEmpresa.NomeEmpresa}, .ID = LicencaUsuario.ID, .LicencaAtiva = LicencaEmpresa.LicencaAtiva, .NumeroMAC = CStr(Funcoes.getMacAddress()), .TipoLicenca = TipoLicencaEnum.Company, .UsuarioMaquina = LicencaUsuario.UsuarioMaquina, .Versao = LicencaUsuario.Versao}
            ClasseSP.Cliente.Set(NoPrincipal, clasLic)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Function ColetaUsuarioAsync() As Class_LicencaSP
        Dim resCLS = ClasseSP.Cliente.Get(NoPrincipal)
        Dim ClasseLIC As New Class_LicencaSP
        ClasseLIC = resCLS.ResultAs(Of Class_LicencaSP)()
        Return ClasseLIC
    End Function

    Function ListarUsuarios() As List(Of Class_LicencaSP)
        Dim usuariosLista As New List(Of Class_LicencaSP)
        Try
            Dim response As FireSharp.Response.FirebaseResponse = ClasseSP.Cliente.Get("Usuarios")
            ' When the node is empty or absent, the response body is the literal "null", so the
            ' empty list is returned without deserialising.
            If response IsNot Nothing AndAlso response.Body <> "null" Then
                ' The keys of this dictionary are discarded, and only the records are returned.
                Dim dadosUsuarios As Dictionary(Of String, Class_LicencaSP) = response.ResultAs(Of Dictionary(Of String, Class_LicencaSP))()
                If dadosUsuarios IsNot Nothing Then
                    usuariosLista = dadosUsuarios.Values.ToList()
                End If
            End If
        Catch ex As Exception
            ' A failure is only logged and still returns the empty list, so callers cannot tell it
            ' from an empty node.
            Console.WriteLine("Erro ao listar usuários: " & ex.Message)
        End Try
        Return usuariosLista
    End Function

    Function AtualizarUsuario(LicencaUsuario As Class_LicencaSP) As Boolean
        Try
            ClasseSP.Cliente.Set(NoPrincipal, LicencaUsuario)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Function RegistrarUsuario(versao As String, InvApp As InventorApp) As Class_LicencaSP
        Try
            ' For example, registering now gives a fresh GUID as ID and a DataExpira 16 days
            ' later.
            Dim clasLic As New Class_LicencaSP With {.DataExpira = Now.AddDays(16), .DataInstalacao = Now, .DataUltimoAcesso = Now, .EmailContato = String.Empty, .Empresa = Nothing, .ID = Guid.NewGuid.ToString, .LicencaAtiva = True, .TipoLicenca = TipoLicencaEnum.Trial, .UsuarioMaquina = Environment.UserName, .Dominio = Environment.UserDomainName, .NumeroMAC = CStr(Funcoes.getMacAddress()), .Versao = versao, .InventorApp = InvApp}
            ClasseSP.Cliente.Set(NoPrincipal, clasLic)
            Return clasLic
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Function ColetarInfo() As Class_Info
        Dim resCLS = ClasseSP.Cliente.Get(NoInfo)
        Dim ClasseLIC As New Class_Info
        ClasseLIC = resCLS.ResultAs(Of Class_Info)()
        Return ClasseLIC
    End Function
End Class
