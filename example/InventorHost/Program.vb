' Does Inventor's part and no more, on the Inventor stand-in: loads the add-in, shows what it put on
' the Assembly ribbon, resets the ribbon as a user would, shows it again and unloads the add-in.
' It presses no button: their handlers open WPF windows, which this machine lacks.
Module Program
    Sub Main()
        Dim Inventor As New Inventor.Application
        Dim AddIn As New Export_IFC.Export_IFC.StandardAddInServer
        AddIn.Activate(New Inventor.ApplicationAddInSite With {.Application = Inventor}, True)
        Console.WriteLine("Add-in loaded:")
        MostraRibbon(Inventor)
        Inventor.UserInterfaceManager.ResetRibbonInterface()
        Console.WriteLine("After the ribbon reset:")
        MostraRibbon(Inventor)
        AddIn.Deactivate()
        Console.WriteLine("Add-in unloaded.")
    End Sub

    Private Sub MostraRibbon(Inventor As Inventor.Application)
        For Each RbnTab In Inventor.UserInterfaceManager.Ribbons("Assembly").RibbonTabs
            Console.WriteLine("  Assembly ribbon, tab {0}", RbnTab.DisplayName)
            For Each Panel In RbnTab.RibbonPanels
                Console.WriteLine("    panel {0}", Panel.DisplayName)
                For Each Control In Panel.CommandControls
                    Console.WriteLine("      button {0}", Control.ControlDefinition.DisplayName)
                Next
            Next
        Next
    End Sub
End Module
