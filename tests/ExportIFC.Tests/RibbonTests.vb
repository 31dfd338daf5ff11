Imports Xunit

Public Class RibbonTests
    Private Shared Function BotoesDoPainel(Inventor As Inventor.Application) As List(Of Inventor.ButtonDefinition)
        ' Single fails the test when the tab or the panel is absent or duplicated, so a rebuild
        ' that added a second copy shows up here.
        Dim Tab = Inventor.UserInterfaceManager.Ribbons("Assembly").RibbonTabs.Single(Function(t) t.DisplayName = "Northwind")
        Dim Painel = Tab.RibbonPanels.Single(Function(p) p.DisplayName = "Export IFC")
        Return Painel.CommandControls.Select(Function(c) c.ControlDefinition).ToList()
    End Function

    <Fact>
    Public Sub Activate_PutsTheThreeButtonsOnTheAssemblyRibbon_AndTheResetPutsThemBack()
        Dim Inventor As New Inventor.Application
        Dim AddIn As New Export_IFC.Export_IFC.StandardAddInServer
        ' True is passed as the first-time flag, the case in which the ribbon controls are
        ' created.
        AddIn.Activate(New Inventor.ApplicationAddInSite With {.Application = Inventor}, True)
        Dim Botoes = BotoesDoPainel(Inventor)
        Assert.Equal({"Execute", "Info", "Register"}, Botoes.Select(Function(b) b.DisplayName))
        ' Every button carries the add-in's client id, which ties its definition to this add-in.
        Assert.All(Botoes, Sub(b) Assert.Equal(Export_IFC.AddInClientID(), b.ClientId))

        ' After a ribbon reset the panel must come back with the same three buttons in the same
        ' order.
        Inventor.UserInterfaceManager.ResetRibbonInterface()
        Assert.Equal({"Execute", "Info", "Register"}, BotoesDoPainel(Inventor).Select(Function(b) b.DisplayName))

        ' Each button reaches its handler, which opens a WPF window: that fails here (PLAN.md).
        For Each Botao In Botoes
            ' Each button still executes its handler, because the definitions taken before the
            ' reset still work.
            Dim Erro = Assert.Throws(Of IO.FileNotFoundException)(Sub() Botao.Execute())
            Assert.Contains("PresentationFramework", Erro.Message)
        Next
        AddIn.Deactivate()
        ' Deactivate must clear the shared application reference so that no Inventor object is
        ' held after unloading.
        Assert.Null(Export_IFC.g_inventorApplication)
    End Sub
End Class
