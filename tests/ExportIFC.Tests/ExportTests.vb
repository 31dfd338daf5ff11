Imports Export_IFC
Imports Export_IFC.InfoModelo3d
Imports Export_IFC.PropriedadeArquivos
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Metodos from an occurrence tree as Main builds it, with the shared settings set as
''' MainForm and Main set them before Metodos runs.</summary>
Public Class ExportTests
    ''' <summary>
    ''' The solid has four vertices in centimetres and the triangles (1,2,3) and (1,3,4). The export
    ''' is expected to scale them by 10, so 2.5 becomes 25. and 0.5 becomes 5. The colour comes from
    ''' convertRGB: 255, 80 and 0 give 1.000, 0.314 and 0.000.
    ''' </summary>
    Private Shared Function Parte(Nome As String, Arquivo As String) As ClasseOcorrencia
        ' One triangle and a point, in centimetres, with 1-based indices.
        Dim Solido As New Solids3d With {.DisplayName = "Solid1",
            .Coordenadas = New List(Of Double) From {0, 0, 0, 1, 0, 0, 0, 2.5, 0, 0, 0, 0.5},
            .Indices = New List(Of Integer) From {1, 2, 3, 1, 3, 4},
            .CorModelo = New CorObjeto With {.R = convertRGB(255), .G = convertRGB(80), .B = convertRGB(0), .NomeCor = "Red", .Opacidade = "0"}}
        ' The material name's apostrophe and ç are expected back as \X\27 and \X\E7. The Origem
        ' vectors, X along (0,1,0) and Z along (0,0,1), are what a Model export writes as
        ' reference direction and axis.
        Return New ClasseOcorrencia With {.Name = Nome, .DisplayName = Nome, .UnicID = Arquivo,
            .TipoDocumento = Inventor.DocumentTypeEnum.kPartDocumentObject,
            .InfoMaterial = New MaterialModelo3D With {.NomeMaterial = "Painter's Aço", .NomeAparencia = "Steel", .NomeCategoria = "Metal", .Espessura = "0"},
            .Origem = New OrigemModelo With {.X = 100, .Y = 200, .Z = 300, .VetorX = {0, 1, 0}, .VetorY = {-1, 0, 0}, .VetorZ = {0, 0, 1}},
            .Geometria = New ClasseModelo3D With {.UnicID = Arquivo, .FullFileName = Arquivo, .ListSolids = New List(Of Solids3d) From {Solido}}}
    End Function

    ''' <summary>An assembly occurrence holding a part, and a part at the top.</summary>
    Private Shared Function Arvore() As ClasseOcorrencia
        ' The assembly occurrence has an empty solid list, so the two face sets that are counted
        ' come from Beam:1 and Plate:1 alone.
        Dim Montagem As New ClasseOcorrencia With {.Name = "Frame:1", .DisplayName = "Frame:1", .UnicID = "C:\Frame.iam",
            .TipoDocumento = Inventor.DocumentTypeEnum.kAssemblyDocumentObject,
            .Geometria = New ClasseModelo3D With {.ListSolids = New List(Of Solids3d)}}
        Montagem.SubOcorrencias.Add(Parte("Beam:1", "C:\Beam.ipt"))
        ' The root stands for the top document and carries only a display name. Its children give
        ' the expected structure: Frame:1 aggregates Beam:1, and Frame:1 and Plate:1 sit directly
        ' in the storey.
        Dim Raiz As New ClasseOcorrencia With {.DisplayName = "Plant.iam"}
        Raiz.SubOcorrencias.Add(Montagem)
        Raiz.SubOcorrencias.Add(Parte("Plate:1", "C:\Plate.ipt"))
        Return Raiz
    End Function

    ''' <summary>
    ''' Plate:1's three properties cover the measures the tests check. Mass 2500 is expected as
    ''' IFCMASSMEASURE(2.50000). Length 2.5 is expected as 25.0, which is what converterValorProp
    ''' (times 10) followed by convertStr (adds .0 to an integer) give. The Description's apostrophe
    ''' becomes \X\27. Beam:1 gets an entry with no properties.
    ''' </summary>
    Private Shared Function Propriedades() As List(Of Class_PropOcorrencia)
        Dim Prop As New Class_PropOcorrencia With {.UnicID = "C:\Plate.ipt", .DisplayName = "Plate.ipt"}
        Prop.ClasseProp.Add(New ClassePropriedadeArquivos With {.Categoria = "Design Tracking Properties", .PropriedadeDefaut = "Mass", .PropriedadeAlterada = "Mass", .Valor = "2500", .TipoPropriedade = Export_IFC.Main.tiposUnidadesEnum.Massa})
        Prop.ClasseProp.Add(New ClassePropriedadeArquivos With {.Categoria = "Design Tracking Properties", .PropriedadeDefaut = "Flat Pattern Length", .PropriedadeAlterada = "Length", .Valor = "2.5", .TipoPropriedade = Export_IFC.Main.tiposUnidadesEnum.Comprimento})
        Prop.ClasseProp.Add(New ClassePropriedadeArquivos With {.Categoria = "Design Tracking Properties", .PropriedadeDefaut = "Description", .PropriedadeAlterada = "Description", .Valor = "Plate d'acier", .TipoPropriedade = Export_IFC.Main.tiposUnidadesEnum.Texto})
        Return New List(Of Class_PropOcorrencia) From {Prop, New Class_PropOcorrencia With {.UnicID = "C:\Beam.ipt"}}
    End Function

    ''' <summary>
    ''' Metodos reads its settings from shared module fields, so each test sets all of them afresh
    ''' here. The assembly's CollectionBehavior stops parallel runs, so no test overwrites another's
    ''' fields mid-export.
    ''' </summary>
    Private Shared Function Exporta(Formato As IFCFormtTypeEnum, Optional Elementos As List(Of ClasseElementosIFC) = Nothing,
                                    Optional IncluirStorey As Boolean = True, Optional IncluirMaterial As Boolean = False,
                                    Optional Definicao As ClassConfigExport.ExportDefinition = ClassConfigExport.ExportDefinition.Assembly,
                                    Optional Transformacao As Transform.TransformAssembly = Nothing, Optional Cancelado As Boolean = False) As List(Of String)
        ModuleGeral.ThisApplication = New Inventor.Application
        ModuleGeral.IncluirMaterial = IncluirMaterial
        ModuleGeral.IncluirOcorrenciaFantasma = False
        ModuleGeral.ClassConfig = New ClassConfigExport With {.ExportDef = Definicao, .Precision = 5}
        ' Nothing becomes an empty TransformAssembly, the no-correction case whose site is
        ' expected at the origin with the default axes.
        Export_IFC.Main.TransformMontagem = If(Transformacao, New Transform.TransformAssembly)
        Export_IFC.Main.NomeAbaPropriedades = "Northwind"
        ' MainForm hands it the window's progress bar; its constructor names that WPF type (PLAN.md).
        VariaveisGerais.geral_ClasseProgresso = Runtime.CompilerServices.RuntimeHelpers.GetUninitializedObject(GetType(ClasseProgresso))
        ' When this is set before the run, no element lines and no closing END-ISO-10303-21 line
        ' are expected.
        VariaveisGerais.geral_ClasseProgresso.ProcessoCancelado = Cancelado
        Dim Info As New ClasseInfoExportIFC With {.FormatoIFC = Formato, .ifcproject = "Plant", .ifcprojectDescription = "", .ifcsite = "Site",
            .ifcsitedescription = "", .ifcbuilding = "Hall", .ifcbuildingdescription = "", .ifcbuildingStorey = "Ground", .ifcbuildingstoreydescription = "",
            .Autor = "user", .NomeArquivo = "Plant.iam", .VersaoApp = "Version: 1.0.0"}
        ' A missing Elementos list becomes an empty one, so every part stays an
        ' IFCBUILDINGELEMENTPROXY.
        Return New Metodos(Arvore(), Propriedades(), Info, If(Elementos, New List(Of ClasseElementosIFC)), 3, IncluirStorey).IFC
    End Function

    ''' <summary>
    ''' The required "(" after the name stops IFCBUILDING from matching IFCBUILDINGSTOREY lines.
    ''' First throws when no line matches, which fails the test.
    ''' </summary>
    Private Shared Function Linha(IFC As List(Of String), Entidade As String) As String
        Return IFC.First(Function(l) l.Contains("=" & Entidade & "("))
    End Function

    ''' <summary>
    ''' "#100=IFCPROJECT(..." gives "#100", the reference other lines use for that entity.
    ''' </summary>
    Private Shared Function Numero(LinhaIFC As String) As String
        Return LinhaIFC.Substring(0, LinhaIFC.IndexOf("="c))
    End Function

    ''' <summary>The location, axis and reference direction of an element's local placement.</summary>
    Private Shared Function Colocacao(IFC As List(Of String), Elemento As String) As String
        ' Matching on the "#12=" prefix means #12 never matches the line of #120.
        Dim Entidade = Function(Id As String) IFC.First(Function(l) l.StartsWith(Id & "="))
        ' Field 5 of the element is its ObjectPlacement, an IFCLOCALPLACEMENT, whose second
        ' argument names the IFCAXIS2PLACEMENT3D. Each of that entity's three arguments names a
        ' point or direction line, and the text between "((" and "));" is kept. A site at the
        ' origin gives "0.00,0.00,0.00 0.0,0.0,1.0 1.0,0.0,0.0".
        Dim Eixos = Entidade(Entidade(Elemento.Split(","c)(5)).Split(","c)(1).TrimEnd(")"c, ";"c))
        Dim Partes = Eixos.Substring(Eixos.IndexOf("("c) + 1).TrimEnd(")"c, ";"c).Split(","c)
        Return String.Join(" ", Partes.Select(Function(e) Entidade(e).Split({"(("}, StringSplitOptions.None)(1).Replace("));", "")))
    End Function

    <Fact>
    Public Sub Ifc4_WritesTheWholeFile()
        Dim IFC = Exporta(IFCFormtTypeEnum.ifc4)
        Assert.Equal("ISO-10303-21;", IFC(0))
        Assert.Contains("FILE_SCHEMA(('IFC4'));", IFC)
        Assert.StartsWith("#100=IFCPROJECT('", Linha(IFC, "IFCPROJECT"))
        ' The first argument of IFCAPPLICATION is the developer, a reference that must resolve to
        ' an IFCORGANIZATION line.
        Dim Desenvolvedor = Linha(IFC, "IFCAPPLICATION").Split({"IFCAPPLICATION("}, StringSplitOptions.None)(1).Split(","c)(0)
        Assert.StartsWith(Desenvolvedor & "=IFCORGANIZATION(", IFC.First(Function(l) l.StartsWith(Desenvolvedor & "=")))
        ' The list must equal its own sorted, distinct copy, so entity numbers rise strictly in
        ' file order with no repeats.
        Dim Numeros = IFC.Where(Function(l) l.StartsWith("#")).Select(Function(l) CInt(Numero(l).Substring(1))).ToList()
        Assert.Equal(Numeros.OrderBy(Function(n) n).Distinct(), Numeros)
        Dim Faces = IFC.Where(Function(l) l.Contains("=IFCTRIANGULATEDFACESET(")).ToList()
        Assert.Equal(2, Faces.Count)
        ' The indices stay 1-based, and the coordinates are Parte's centimetre points times 10.
        Assert.Contains(",$,.T.,((1,2,3),(1,3,4)),$);", Faces(0))
        Assert.Contains("=IFCCARTESIANPOINTLIST3D(((0.,0.,0.),(10.,0.,0.),(0.,25.,0.),(0.,0.,5.)));", String.Join(vbLf, IFC))

        Dim Montagem = Numero(Linha(IFC, "IFCELEMENTASSEMBLY"))
        Dim Proxies = IFC.Where(Function(l) l.Contains("=IFCBUILDINGELEMENTPROXY(")).Select(Function(l) Numero(l)).ToList()
        ' Beam:1 is written first, so Proxies(0) is the part aggregated under the assembly.
        ' Proxies(1) is Plate:1, which the storey contains next to the assembly.
        Assert.Contains(String.Format(",{0},({1}));", Montagem, Proxies(0)), IFC.First(Function(l) l.Contains("=IFCRELAGGREGATES(") AndAlso l.Contains("," & Montagem & ",")))
        Dim Storey = Numero(Linha(IFC, "IFCBUILDINGSTOREY"))
        Assert.EndsWith(String.Format(",({0},{1}),{2});", Montagem, Proxies(1), Storey), Linha(IFC, "IFCRELCONTAINEDINSPATIALSTRUCTURE"))

        Dim PropertySet = Linha(IFC, "IFCPROPERTYSET")
        ' The set takes its name from NomeAbaPropriedades, and only Plate:1's proxy is related to
        ' it.
        Assert.Contains(",'Northwind',$,(", PropertySet)
        Assert.Contains("'Mass',$,IFCMASSMEASURE(2.50000),$", String.Join(vbLf, IFC))
        Assert.Contains("'Length',$,IFCLENGTHMEASURE(25.0),$", String.Join(vbLf, IFC))
        Assert.Contains("'Description',$,IFCLABEL('Plate d\X\27acier'),$", String.Join(vbLf, IFC))
        Assert.Contains(String.Format(",({0}),{1});", Proxies(1), Numero(PropertySet)), Linha(IFC, "IFCRELDEFINESBYPROPERTIES"))
        Assert.Contains("=IFCCOLOURRGB('Red',1.000,0.314,0.000);", String.Join(vbLf, IFC))
        Assert.Equal("END-ISO-10303-21;", IFC.Last())
    End Sub

    <Fact>
    Public Sub Ifc2x3_WritesFacetedBreps()
        Dim IFC = Exporta(IFCFormtTypeEnum.ifc2x3)
        Assert.Contains("FILE_SCHEMA(('IFC2X3'));", IFC)
        Assert.DoesNotContain(IFC, Function(l) l.Contains("IFCTRIANGULATEDFACESET"))
        Assert.Equal(2, IFC.Where(Function(l) l.Contains("=IFCFACETEDBREP(")).Count)
        Dim Casca = Linha(IFC, "IFCCLOSEDSHELL")
        ' "IFCCLOSEDSHELL((#a,#b));" splits at its one comma into two parts, one face for each
        ' triangle.
        Assert.Equal(2, Casca.Split(","c).Length)
        ' In IFC2X3 each vertex is its own IFCCARTESIANPOINT. 2.5 cm is written "25.", the form
        ' FormatComPonto gives to whole numbers.
        Assert.Contains("=IFCCARTESIANPOINT((0.,25.,0.));", String.Join(vbLf, IFC))
        Assert.Equal("END-ISO-10303-21;", IFC.Last())
    End Sub

    <Fact>
    Public Sub ElementTypeStoreyAndMaterials()
        ' Rows are matched by occurrence name, so Plate:1 becomes an IFCSLAB.
        Dim IFC = Exporta(IFCFormtTypeEnum.ifc4, New List(Of ClasseElementosIFC) From {
                          New ClasseElementosIFC With {.Name = "Plate:1", .IFCElement = "IfcSlab"}, New ClasseElementosIFC With {.Name = "Beam:1", .IFCElement = ""}},
                          IncluirStorey:=False, IncluirMaterial:=True)
        Dim Laje = Linha(IFC, "IFCSLAB")
        Assert.Contains("'Plate:1'", Laje)
        ' A row left without a choice keeps the proxy.
        Assert.Contains("'Beam:1'", Linha(IFC, "IFCBUILDINGELEMENTPROXY"))
        Assert.DoesNotContain(IFC, Function(l) l.Contains("IFCBUILDINGSTOREY"))
        ' With no storey, the parts are contained directly in the building, so the containment
        ' ends with the building's number.
        Assert.EndsWith("," & Numero(Linha(IFC, "IFCBUILDING")) & ");", Linha(IFC, "IFCRELCONTAINEDINSPATIALSTRUCTURE"))
        Dim Camadas = IFC.Where(Function(l) l.Contains("=IFCMATERIALLAYERSET(")).ToList()
        ' There are two layer sets, one for each part; the assembly occurrence has no
        ' InfoMaterial.
        Assert.Equal(2, Camadas.Count)
        ' The apostrophe gives \X\27 and ç (U+00E7) gives \X\E7, since ConvertHexToChars encodes
        ' characters from 128 to 255 with two hex digits.
        Assert.EndsWith(",'Painter\X\27s A\X\E7o',$);", Camadas(0))
        Assert.Contains("=IFCMATERIAL('Painter\X\27s A\X\E7o');", String.Join(vbLf, IFC))
        Assert.Contains("=IFCMATERIALLAYER(", String.Join(vbLf, IFC))
        ' The last material association lists the slab's number among its related objects.
        Assert.Contains("(" & Numero(Laje) & "),", IFC.Last(Function(l) l.Contains("=IFCRELASSOCIATESMATERIAL(")))
    End Sub

    Private Shared Function Site(Transformacao As Transform.TransformAssembly) As String
        Dim IFC = Exporta(IFCFormtTypeEnum.ifc4, Transformacao:=Transformacao)
        Return Colocacao(IFC, Linha(IFC, "IFCSITE"))
    End Function

    <Fact>
    Public Sub PlacementOfTheSiteAndOfTheParts()
        ' With no correction, the site sits at the origin with axis Z and reference X, written
        ' with fewer decimals than the corrected cases.
        Assert.Equal("0.00,0.00,0.00 0.0,0.0,1.0 1.0,0.0,0.0", Site(Nothing))
        Dim Correcao = Function(Eixo As String) New Transform.TransformAssembly With {
            .Trans = New Transform.Translation With {.X = "100", .Y = "-20.5", .Z = "3", .EixoRotacao = Eixo, .AngRotacao = "90"}}
        ' Correcao turns 90 degrees about the named axis and moves by 100, -20.5 and 3, written
        ' 100., -20.5 and 3. About X the reference stays 1,0,0 and the axis leaves Z. About Z the
        ' axis stays 0,0,1.
        Assert.Equal("100.,-20.5,3. 0.0000,1.0000,0.0000 1.0000,0.0000,0.0000", Site(Correcao("X")))
        Assert.Equal("100.,-20.5,3. -1.0000,0.0000,0.0000 0.0000,0.0000,1.0000", Site(Correcao("Y")))
        Assert.Equal("100.,-20.5,3. 0.0000,0.0000,1.0000 0.0000,-1.0000,0.0000", Site(Correcao("Z")))
        Dim ComOrigem = Correcao("Z")
        ' Once an Origin is set, the site is expected at 12.5, 0, -4 with six decimals and with
        ' the default axes, even though Trans still turns about Z.
        ComOrigem.Origin = New Transform.Origin With {.X = 12.5, .Y = 0, .Z = -4}
        Assert.Equal("12.500000,0.000000,-4.000000 0.000000,0.000000,1.000000 1.000000,0.000000,0.000000", Site(ComOrigem))

        ' Model: each part is placed by its occurrence, its Z vector as axis and X as reference.
        Dim IFC = Exporta(IFCFormtTypeEnum.ifc4, Definicao:=ClassConfigExport.ExportDefinition.Model)
        ' Beam:1 is the first proxy, placed at Origem's 100, 200, 300 with four decimals.
        Assert.Equal("100.0000,200.0000,300.0000 0.000000,0.000000,1.000000 0.000000,1.000000,0.000000", Colocacao(IFC, Linha(IFC, "IFCBUILDINGELEMENTPROXY")))
    End Sub

    <Fact>
    Public Sub ACancelledRunStopsWriting()
        Dim IFC = Exporta(IFCFormtTypeEnum.ifc4, Cancelado:=True)
        Assert.DoesNotContain(IFC, Function(l) l.Contains("IFCBUILDINGELEMENTPROXY") OrElse l.Contains("IFCELEMENTASSEMBLY"))
        Assert.DoesNotContain("END-ISO-10303-21;", IFC)
    End Sub
End Class
