Imports Export_IFC
Imports Xunit

Public Class SettingsTests
    <Fact>
    Public Sub SalvarDados_ThenLeituraDados_GivesBackEveryField()
        ' GetTempFileName creates an empty file, which SalvarDados then overwrites.
        Dim Arquivo = IO.Path.GetTempFileName()
        Dim Salva As New ClasseInfoSave With {.IFCFormat = "1", .IFCProject = "Plant", .IFCProjectDescription = "New plant", .IFCSite = "Site",
            .IFCSiteDescription = "North", .IFCBuilding = "Hall", .IFCBuildingDescrption = "Main hall", .IFCBuildingStorey = "Ground",
            .IFCBuildingStoreyDescrption = "Level 0", .IFCTabName = "Northwind",
            .IFCPropertiesStandard = New List(Of ClasseInfoSave.IFCPropStandard) From {New ClasseInfoSave.IFCPropStandard With {.Name = "Part-Number", .Value = "Code"}},
            .IFCPropertiesCustom = New List(Of ClasseInfoSave.IFCPropCustom) From {New ClasseInfoSave.IFCPropCustom With {.Name = "Cost-Center", .Type = "Texto"}},
            .IFCTransform = New ClasseInfoSave.IFCTrans With {.X = "10", .Y = "20", .Z = "30", .RotAxis = "Z", .RotValue = "45"},
            .IFCAssemblyOrigem = New ClasseInfoSave.IFCOrigem With {.Filter = "UCS", .X = "1.5", .Y = "2.5", .Z = "3.5"},
            .Tolerance = 0.005, .IncludePhanton = True, .IncludeReference = True, .IncludeHiden = True, .IncludeSurface = True,
            .IncludeMaterialLayer = False, .IncludeBuildingStorey = False, .ConversionType = "Colors", .Resolution = "Custom"}
        ModuloSave.SalvarDados(Arquivo, Salva)
        ' Reading the file back right after writing it tests that the writer and the reader agree
        ' on the element order and names.
        Dim Lida = ModuloSave.LeituraDados(Arquivo)

        Assert.Equal({"1", "Plant", "New plant", "Site", "North", "Hall", "Main hall", "Ground", "Level 0", "Northwind"},
                     {Lida.IFCFormat, Lida.IFCProject, Lida.IFCProjectDescription, Lida.IFCSite, Lida.IFCSiteDescription, Lida.IFCBuilding,
                      Lida.IFCBuildingDescrption, Lida.IFCBuildingStorey, Lida.IFCBuildingStoreyDescrption, Lida.IFCTabName})
        ' A hyphen in a property name reads back as a space, so "Part-Number" becomes "Part
        ' Number", while the value keeps its text.
        Assert.Equal("Part Number=Code", String.Join(";", Lida.IFCPropertiesStandard.Select(Function(p) p.Name & "=" & p.Value)))
        Assert.Equal("Cost Center=Texto", String.Join(";", Lida.IFCPropertiesCustom.Select(Function(p) p.Name & "=" & p.Type)))
        Assert.Equal({"10", "20", "30", "Z", "45"}, {Lida.IFCTransform.X, Lida.IFCTransform.Y, Lida.IFCTransform.Z, Lida.IFCTransform.RotAxis, Lida.IFCTransform.RotValue})
        Assert.Equal({"UCS", "1.5", "2.5", "3.5"}, {Lida.IFCAssemblyOrigem.Filter, Lida.IFCAssemblyOrigem.X, Lida.IFCAssemblyOrigem.Y, Lida.IFCAssemblyOrigem.Z})
        ' Tolerance is compared exactly as a Double, so its trip through text must keep 0.005
        ' without rounding.
        Assert.Equal(0.005, Lida.Tolerance)
        ' All six flags are set against their defaults, the first four True and the last two
        ' False, so a flag that is not read would fail here.
        Assert.Equal({True, True, True, True, False, False}, {Lida.IncludePhanton, Lida.IncludeReference, Lida.IncludeHiden, Lida.IncludeSurface, Lida.IncludeMaterialLayer, Lida.IncludeBuildingStorey})
        Assert.Equal({"Colors", "Custom"}, {Lida.ConversionType, Lida.Resolution})

        ' A list left as Nothing still writes its container, so the other list is read in place.
        Salva.IFCPropertiesStandard = Nothing
        ' Writing over the same file checks that a second save replaces the first and does not
        ' append to it.
        ModuloSave.SalvarDados(Arquivo, Salva)
        Lida = ModuloSave.LeituraDados(Arquivo)
        ' The file is deleted before the asserts, so a failing assert leaves no temp file behind.
        IO.File.Delete(Arquivo)
        ' A list saved as Nothing reads back as Nothing, not as an empty list.
        Assert.Null(Lida.IFCPropertiesStandard)
        Assert.Equal("Cost Center=Texto", String.Join(";", Lida.IFCPropertiesCustom.Select(Function(p) p.Name & "=" & p.Type)))
    End Sub

    <Fact>
    Public Sub LeituraDados_WithoutTheTrailingSettings_GivesTheirDefaults()
        Dim Arquivo = IO.Path.GetTempFileName()
        ' The nine information elements have arbitrary names, so the reader takes them by
        ' position. The property lists are empty and IFCOptions has no children, which leaves
        ' every option to its default.
        IO.File.WriteAllText(Arquivo, "<IFCData><IFCInformation><a/><b/><c/><d/><e/><f/><g/><h/><i/></IFCInformation>" &
                             "<IFCProperties><IFCTABName/><IFCPropertiesStandard/><IFCPropertiesCustom/></IFCProperties><IFCOptions/></IFCData>")
        Dim Lida = ModuloSave.LeituraDados(Arquivo)
        IO.File.Delete(Arquivo)
        ' An empty standard-properties element reads as Nothing, the same as a list that was never
        ' saved.
        Assert.Null(Lida.IFCPropertiesStandard)
        ' A missing transform or origin element gives Nothing, so code using these must check them
        ' before reading X, Y or Z.
        Assert.Null(Lida.IFCTransform)
        Assert.Null(Lida.IFCAssemblyOrigem)
        ' The default tolerance is 0.05, ten times the value saved in the round-trip test.
        Assert.Equal(0.05, Lida.Tolerance)
        ' Without options, only the material-layer and building-storey flags default to True.
        Assert.Equal({False, False, False, False, True, True}, {Lida.IncludePhanton, Lida.IncludeReference, Lida.IncludeHiden, Lida.IncludeSurface, Lida.IncludeMaterialLayer, Lida.IncludeBuildingStorey})
        ' The conversion type and resolution default to "Occurence Model" and "Very High", spelled
        ' exactly as the reader returns them.
        Assert.Equal({"Occurence Model", "Very High"}, {Lida.ConversionType, Lida.Resolution})
    End Sub
End Class
