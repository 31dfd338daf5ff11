Imports ExportIFC_Server
Imports Xunit

Public Class LicencaTests
    ''' <summary>Execute, Info and Register each start with this, as ModuloRibbonCustom makes it.</summary>
    <Fact>
    Public Sub ClassServer_EndsInTheLicenceServersRefusal_AndGivesNoTrial()
        ' The Inventor version is read from a new Application so that the info matches what the
        ' add-in sends.
        Dim InfoInvApp As New InventorApp With {.Versao = New Inventor.Application().SoftwareVersion.DisplayName}
        ' The constructor throws for the add-in's own version instead of giving a trial licence,
        ' so every ribbon handler built on it must expect this exception.
        Dim Erro = Assert.Throws(Of UnauthorizedAccessException)(Function() New Class_Server(Export_IFC.ModuloFuncoes.VersaoApp(), InfoInvApp))
        Assert.Contains("Permission denied", Erro.Message)
    End Sub

    <Fact>
    Public Sub Servicos_WhenTheLicenceServerRefuses()
        Dim Servidor As New Servicos
        Dim Usuario As New Class_LicencaSP With {.ID = "1", .UsuarioMaquina = "user"}
        Dim Empresa As New Class_LicencaMP With {.ID = "key", .NomeEmpresa = "Company", .DataExpira = Now.AddYears(1), .LicencaAtiva = True}
        ' With the server refusing, both Boolean calls report False instead of throwing.
        Assert.False(Servidor.AdicionarEmpresaUsuario(Usuario, Empresa, "user@company.example"))
        Assert.False(Servidor.AtualizarUsuario(Usuario))
        ' RegistrarUsuario gives Nothing and ListarUsuarios an empty list, so these four calls
        ' hide the refusal from their callers.
        Assert.Null(Servidor.RegistrarUsuario("1.0.0", New InventorApp With {.Versao = "2025"}))
        Assert.Empty(Servidor.ListarUsuarios())
        ' The Async methods throw at the call itself, before any task is returned, so a caller's
        ' Await never sees the exception; a Try block must wrap the call.
        Assert.Throws(Of UnauthorizedAccessException)(Function() Servidor.ColetaUsuarioAsync())
        Assert.Throws(Of UnauthorizedAccessException)(Function() Servidor.ColetarEmpresaAsync("Company"))
        Assert.Throws(Of UnauthorizedAccessException)(Function() Servidor.ColetarInfo())
        ' CriarEmpresa lets the exception through as well, unlike the calls above it.
        Assert.Throws(Of UnauthorizedAccessException)(Sub() Servidor.CriarEmpresa(Empresa))
    End Sub

    ''' <summary>The server's version as action_Execute turns it into a number for HasUpdate.</summary>
    Private Shared Function VersaoDecimal(Versao As String) As Double
        ' Expects exactly three dot-separated parts; fewer parts raise an index error.
        Dim Partes = Versao.Split("."c)
        ' Major and minor are concatenated with DecimalBuild of the build into one string, which
        ' VB converts to Double on return, so "2.1.4" becomes "21" followed by DecimalBuild("4").
        Return String.Format("{0}{1}{2}", Partes(0), Partes(1), Export_IFC.ModuloFuncoes.DecimalBuild(Partes(2)))
    End Function

    <Fact>
    Public Sub HasUpdate_OnlyForANewerServerVersion()
        ' CInt on each part normalises the add-in's version, so neighbouring versions can be built
        ' by adding to single parts.
        Dim Partes = Export_IFC.ModuloFuncoes.VersaoApp().Split("."c).Select(Function(p) CInt(p)).ToArray()
        Dim Propria = String.Join(".", Partes)
        Dim NovoBuild = String.Format("{0}.{1}.{2}", Partes(0), Partes(1), Partes(2) + 1)
        ' Raising the minor version resets the build to 0, so the test checks that the minor part
        ' outweighs any build number.
        Dim NovoMinor = String.Format("{0}.{1}.{2}", Partes(0), Partes(1) + 1, 0)
        ' An older major version with the highest minor and build, 9.9, must still not count as an
        ' update.
        Dim Antigo = String.Format("{0}.{1}.{2}", Partes(0) - 1, 9, 9)
        Assert.True(Export_IFC.ModuloFuncoes.HasUpdate(VersaoDecimal(NovoBuild)))
        Assert.True(Export_IFC.ModuloFuncoes.HasUpdate(VersaoDecimal(NovoMinor)))
        ' An equal version is not an update, so HasUpdate needs a strictly greater number.
        Assert.False(Export_IFC.ModuloFuncoes.HasUpdate(VersaoDecimal(Propria)))
        Assert.False(Export_IFC.ModuloFuncoes.HasUpdate(VersaoDecimal(Antigo)))
    End Sub
End Class
