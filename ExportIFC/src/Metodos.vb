''' <summary>
''' Builds an IFC model as a list of ISO-10303-21 (STEP) text lines from an assembly occurrence
''' tree, its property lists and the export settings. The constructor drives the work: it writes the
''' project, site, building and optional storey, then the property sets, then one element or
''' assembly per occurrence, recursing into sub-occurrences through ListaSubOcc. Every builder
''' reserves a number from the shared ID counter, appends its line to IFC and returns a "#n"
''' reference. Nested builders run while the parent's line is still being formatted, so children are
''' appended before their parent; ReordenaLista therefore sorts the lines by number before Header
''' and Foot wrap them. Fields such as IDOwnerHistory, IDGeometric and IDLocalPlaceament must be set
''' by the early builders before any element is written.
''' </summary>
Friend Class Metodos

#Region "Variables"
    'Variáveis contendo ID do Header
    Dim ID As Integer
    ''' <summary>
    ''' Entity references in "#n" form, filled in by the early builders and read later:
    ''' IDOwnerHistory by every rooted entity, IDGeometric by each representation subcontext, and
    ''' IDLocalPlaceament (the site placement) as the parent placement of the building, the storey
    ''' and every element.
    ''' </summary>
    Dim IDProject, IDSite, IDBuilding, IDBuildingStorey, IDOwnerHistory, IDLocalPlaceament, IDGeometric, IDGeometricSubContext As String
    'Lista de Código IFC
    Public Property IFC As List(Of String)
    ''' <summary>
    ''' References of the top-level elements and assemblies; the last step of the constructor lists
    ''' them as the contents of the building or storey.
    ''' </summary>
    Dim ListaProxy As List(Of String)
    'Estrutura Separadas
    Dim InfoIFC As ClasseInfoExportIFC
    'Modelo Referência
    Dim lstElementos As List(Of ClasseElementosIFC)
    'Processamento 
    Dim Cont As Integer
    Dim ListaGeralCores As List(Of ProcuraValores.ProcuraCor)
    ''' <summary>
    ''' Pairs each occurrence UnicID with the "#n" of its property set; it is filled before any
    ''' element is written so that element builders can link properties by ID.
    ''' </summary>
    Dim ListaGeralPropriedades As List(Of ProcuraValores.ClassePropriedades)

    ''' <summary>
    ''' Progress log: gets one step for each phase and one excluded-file entry for each top-level
    ''' occurrence whose export threw.
    ''' </summary>
    Public Property Report As ClasseReport
#End Region

#Region "Criação do Arquivo Geral"
    ''' <summary>
    ''' Order matters here: ifcproject must run first because it sets IDOwnerHistory and
    ''' IDGeometric, and ifcSite must come before building and storey because it sets
    ''' IDLocalPlaceament, which both of them use.
    ''' </summary>
    Sub New(EstruturaMontagem As InfoModelo3d.ClasseOcorrencia, ListaPropriedades As List(Of PropriedadeArquivos.Class_PropOcorrencia),
            ClasseInfo As ClasseInfoExportIFC, ListaElementosIFC As List(Of ClasseElementosIFC), TotalOcorrencias As Integer, incluirStorey As Boolean)
        'Configuração da Classe 
        InfoIFC = ClasseInfo
        ListaProxy = New List(Of String)
        lstElementos = ListaElementosIFC
        ' The counter is incremented before each use, so the project becomes #100 and its owner
        ' history, created while the project line is formatted, becomes #101.
        ID = 99
        IFC = New List(Of String)
        Report = New ClasseReport With {.DataRelatorio = Now}
        ListaGeralPropriedades = New List(Of ProcuraValores.ClassePropriedades)
        ListaGeralCores = New List(Of ProcuraValores.ProcuraCor)
        ifcproject()
        ifcSite()
        ' Each spatial level is aggregated into the one above right after it is written: project,
        ' then site, then building, then storey.
        ifcrelaggreates(IDProject, IDSite)
        ifcbuilding()
        ifcrelaggreates(IDSite, IDBuilding)
        Dim IdLocComposition = IDBuilding
        ' With a storey, elements are contained in the storey instead of the building;
        ' IdLocComposition carries that choice to the final containment relation.
        If incluirStorey Then
            ifcbuildingStorey()
            ifcrelaggreates(IDBuilding, IDBuildingStorey)
            IdLocComposition = IDBuildingStorey
        End If
        ReportStep(Report, "Create IFC Models")
        'Loop nas ocorrências para criação das propriedades
        For Each PropOcc In ListaPropriedades
            ' Property sets are written before any element because element builders find them in
            ' ListaGeralPropriedades by UnicID; an occurrence with no properties gets no set and
            ' so no relation.
            If PropOcc.ClasseProp.Count > 0 Then
                ListaGeralPropriedades.Add(New ProcuraValores.ClassePropriedades With {.Index = ifcPropertySet(PropOcc.ClasseProp), .ID = PropOcc.UnicID})
            End If
        Next
        ReportStep(Report, "Create IFC Body")
        'Loop para criação das operações
        For Each Occ In EstruturaMontagem.SubOcorrencias
            ' Each top-level occurrence has its own Try, so one failure skips only that
            ' occurrence; lines already appended for it before the exception stay in IFC.
            Try
                Cont += 1
                ' Cancellation returns from the constructor at once and skips the containment
                ' relation, the sorting, the header and the footer, so IFC then holds unsorted
                ' lines only.
                If ProcessoCancelado() Then Exit Sub
                ' An occurrence with children becomes an element assembly; a leaf becomes an
                ' element only when it has solids, and otherwise it is left out.
                If Occ.SubOcorrencias.Count > 0 Then
                    If ProcessoCancelado() Then Exit Sub
                    Dim IFCAssembly = ifcElementAssembly(Occ)
                    ' One aggregation links the assembly to the references that ListaSubOcc
                    ' returns; only the assembly joins ListaProxy, and its parts are reached
                    ' through it.
                    ifcrelaggreates(IFCAssembly, String.Join(",", ListaSubOcc(Occ.SubOcorrencias)))
                    ListaProxy.Add(IFCAssembly)
                Else
                    If ProcessoCancelado() Then Exit Sub
                    If Occ.Geometria.ListSolids.Count > 0 Then
                        ListaProxy.Add(ifcbuildingelementproxy(Occ))
                    End If
                End If
            Catch ex As Exception
                ' The failure goes both to the step log and to ListaArquivosExcluidos, with the
                ' exception message as the reason.
                ReportStep(Report, String.Format("Ignore File: {0}", Occ.Name))
                Report.ListaArquivosExcluidos.Add(New ClasseReport.ArquivosExcluidos With {.Motivo = ex.Message, .Nome = Occ.Name})
            End Try
        Next

        'Relação do Proxy com o Sítio
        ifcrelcontainedinspatialstructure(ListaProxy, IdLocComposition)
        ' Sorting must happen before Header and Foot: their lines have no leading "#n=" and would
        ' fail the integer parse in ReordenaLista.
        ReordenaLista()
        ReportStep(Report, "Create Header")
        ' Header inserts at the top of the sorted list and Foot appends at the end, so together
        ' they frame the DATA section.
        Header()
        ReportStep(Report, "Create Foot")
        Foot()
    End Sub

#End Region

#Region "Gera Subocorrências"

    ''' <summary>
    ''' Recursive counterpart of the constructor loop for nested occurrences. It returns the
    ''' references of the elements and assemblies made for the given children in input order, and it
    ''' skips Nothing entries and childless occurrences without solids. On cancellation it returns
    ''' Nothing. There is no Try for each child, so an exception reaches the handler of the
    ''' enclosing top-level occurrence.
    ''' </summary>
    Private Function ListaSubOcc(Ocorrencias As List(Of InfoModelo3d.ClasseOcorrencia)) As List(Of String)
        If ProcessoCancelado() Then Exit Function
        Dim Lista As New List(Of String)
        For Each Occ In Ocorrencias
            Cont += 1
            If Occ IsNot Nothing Then
                If Occ.SubOcorrencias.Count > 0 Then
                    Dim IFCAssembly = ifcElementAssembly(Occ)
                    ' Depth-first: a child assembly's own children are created and aggregated
                    ' before it is added to this level's list.
                    ifcrelaggreates(IFCAssembly, String.Join(",", ListaSubOcc(Occ.SubOcorrencias)))
                    Lista.Add(IFCAssembly)
                Else
                    If Occ.Geometria.ListSolids.Count > 0 Then
                        Lista.Add(ifcbuildingelementproxy(Occ))
                    End If
                End If
            End If
        Next
        Return Lista
    End Function

#End Region

#Region "Subrotinas para Cria projeção de forma geométrica"

    ''' <summary>
    ''' Writes the root project with its owner history, a 3D world context at the origin and SI
    ''' units in which length is the millimetre and mass the kilogram; all referenced entities are
    ''' created while the format arguments are evaluated.
    ''' </summary>
    Private Sub ifcproject()
        Dim lstunit = New List(Of String)
        ' Each string is the attribute list of one IFCSIUNIT: dimensions '*', unit type, prefix
        ' ('$' for none) and name.
        lstunit.Add("*,.LENGTHUNIT.,.MILLI.,.METRE.")
        lstunit.Add("*,.AREAUNIT.,$,.SQUARE_METRE.")
        lstunit.Add("*,.VOLUMEUNIT.,$,.CUBIC_METRE.")
        lstunit.Add("*,.MASSUNIT.,.KILO.,.GRAM.")
        ' String.Format arguments are evaluated left to right, so ID is read as this project's
        ' number before ifcownerhistory and the other builders advance it.
        ID += 1
        IDProject = String.Format("#{0}", ID)
        IFC.Add(String.Format("#{0}=IFCPROJECT('{1}',{2},{3},{4},$,'Project Name','Project Status',({5}),{6});", ID, rndString(),
                              ifcownerhistory(), ReadString(InfoIFC.ifcproject), ReadString(InfoIFC.ifcprojectDescription),
                              ifcgeometricrepresentationcontext({"0.0", "0.0", "0.0"}, Nothing, Nothing), ifcUnitAssigment(lstunit)))
    End Sub

    ''' <summary>
    ''' Creates the owner history that every rooted entity shares and records it in IDOwnerHistory.
    ''' The creation date is the number of seconds since the Unix epoch in UTC, and CInt rounds it
    ''' to a whole number.
    ''' </summary>
    Function ifcownerhistory() As String
        ID += 1
        ' ID_Aux keeps this entity's number because the nested builders called while formatting
        ' move ID on.
        Dim ID_Aux As Integer = ID
        IDOwnerHistory = String.Format("#{0}", ID_Aux)
        IFC.Add(String.Format("#{0}=IFCOWNERHISTORY({1},{2},$,.NOCHANGE.,$,$,$,{3});", ID, IfcPersonAndOrganization(),
                              IfcApplication(), CInt((DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalSeconds)))
        Return String.Format("#{0}", ID_Aux)
    End Function

    ''' <summary>
    ''' Creates a person and an organization as separate entities and links them.
    ''' </summary>
    Function IfcPersonAndOrganization() As String
        ID += 1
        Dim ID_Aux As Integer = ID
        IFC.Add(String.Format("#{0}=IFCPERSONANDORGANIZATION({1},{2},$);", ID, ifcperson(), ifcorganization()))
        Return String.Format("#{0}", ID_Aux)
    End Function

    ''' <summary>
    ''' Writes the application record and creates a new organization entity on each call; the
    ''' version field comes from ModuleGeral.ThisApplication.ComparisonVersion, and the other fields
    ''' are fixed text.
    ''' </summary>
    Function IfcApplication() As String
        ID += 1
        Dim ID_Aux As Integer = ID
        '#78= IFCAPPLICATION(#3, '2011', 'Autodesk Revit 2012 (ENU)', 'Revit');
        IFC.Add(String.Format("#{0}=IFCAPPLICATION({1},'{2}','Autodesk Revit 2023 (ENU)','Revit');", ID, ifcorganization(),
                              ModuleGeral.ThisApplication.ComparisonVersion))
        Return String.Format("#{0}", ID_Aux)
    End Function

    ''' <summary>
    ''' Creates the 3D model context with precision 0.01 and a world placement built from the given
    ''' point and directions. Recording IDGeometric lets every later subcontext point back to it, so
    ''' this must run before any shape is written.
    ''' </summary>
    Function ifcgeometricrepresentationcontext(cartesiansPts() As String, direction1() As String, direction2() As String) As String
        ID += 1
        Dim ID_Aux As Integer = ID
        IDGeometric = String.Format("#{0}", ID_Aux)
        IFC.Add(String.Format("#{0}=IFCGEOMETRICREPRESENTATIONCONTEXT($,'Model',3,0.01,{1},$);", ID, ifcaxis2placement3d(cartesiansPts, direction1, direction2)))
        Return String.Format("#{0}", ID_Aux)
    End Function

    ''' <summary>
    ''' Adds a 'Body' subcontext of the main context; each call writes a new one, which gives one
    ''' subcontext per shape representation.
    ''' </summary>
    Function IfcGeometricRepresentationSubContext() As String
        ID += 1
        Dim ID_Aux As Integer = ID
        IDGeometricSubContext = String.Format("#{0}", ID_Aux)
        IFC.Add(String.Format("#{0}=IFCGEOMETRICREPRESENTATIONSUBCONTEXT('Body','Model',*,*,*,*,{1},$,.MODEL_VIEW.,$);", ID, IDGeometric))
        Return String.Format("#{0}", ID_Aux)
    End Function

#End Region
#Region "Subrotinas para Cria Estrutura de unidades"

    ''' <summary>
    ''' Builds the site placement from Main.TransformMontagem. With no transform the site sits at
    ''' the origin with axis (0,0,1) and reference direction (1,0,0). Trans supplies an offset and a
    ''' rotation about one named axis; Origin, when present, replaces the offset and resets the
    ''' directions. In every number ',' is replaced by '.' because the current culture may use a
    ''' decimal comma.
    ''' </summary>
    Private Sub ifcSite()
        ' Defaults: the offsets are 0.00, XLis is the placement axis and YLis is the reference
        ' direction.
        Dim XOffset As String = Format(0, "0.00").Replace(",", ".")
        Dim YOffset As String = Format(0, "0.00").Replace(",", ".")
        Dim ZOffset As String = Format(0, "0.00").Replace(",", ".")
        Dim XLis_1 As String = Convert.ToDecimal(0.0R).ToString("0.0").Replace(",", ".")
        Dim XLis_2 As String = Convert.ToDecimal(0.0R).ToString("0.0").Replace(",", ".")
        Dim XLis_3 As String = Convert.ToDecimal(1.0R).ToString("0.0").Replace(",", ".")
        Dim YLis_1 As String = Convert.ToDecimal(1.0R).ToString("0.0").Replace(",", ".")
        Dim YLis_2 As String = Convert.ToDecimal(0.0R).ToString("0.0").Replace(",", ".")
        Dim YLis_3 As String = Convert.ToDecimal(0.0R).ToString("0.0").Replace(",", ".")
        If Main.TransformMontagem.Trans IsNot Nothing Then
            XOffset = FormatComPonto(Main.TransformMontagem.Trans.X)
            YOffset = FormatComPonto(Main.TransformMontagem.Trans.Y)
            ZOffset = FormatComPonto(Main.TransformMontagem.Trans.Z)
            ' Converts degrees to radians, so 90 becomes pi/2.
            Dim AngRotacao As Double = Math.PI * CDbl(Main.TransformMontagem.Trans.AngRotacao) / 180.0
            ' Only the placement directions change with the axis; an EixoRotacao other than X, Y
            ' or Z keeps the defaults.
            Select Case Main.TransformMontagem.Trans.EixoRotacao
                ' A rotation about X tilts the axis to (0, sin a, cos a) and keeps the reference
                ' direction (1,0,0).
                Case "X"
                    XLis_1 = Convert.ToDecimal(0.0).ToString("0.0000").Replace(",", ".")
                    XLis_2 = Convert.ToDecimal(Math.Sin(AngRotacao)).ToString("0.0000").Replace(",", ".")
                    XLis_3 = Convert.ToDecimal(Math.Cos(AngRotacao)).ToString("0.0000").Replace(",", ".")
                    YLis_1 = Convert.ToDecimal(1.0R).ToString("0.0000").Replace(",", ".")
                    YLis_2 = Convert.ToDecimal(0.0R).ToString("0.0000").Replace(",", ".")
                    YLis_3 = Convert.ToDecimal(0.0R).ToString("0.0000").Replace(",", ".")
                ' A rotation about Y gives axis (sin(-a), 0, cos a) and reference direction (cos
                ' a, 0, sin a).
                Case "Y"
                    XLis_1 = Convert.ToDecimal(Math.Sin(-AngRotacao)).ToString("0.0000").Replace(",", ".")
                    XLis_2 = Convert.ToDecimal(0.0R).ToString("0.0000").Replace(",", ".")
                    XLis_3 = Convert.ToDecimal(Math.Cos(AngRotacao)).ToString("0.0000").Replace(",", ".")
                    YLis_1 = Convert.ToDecimal(Math.Cos(AngRotacao)).ToString("0.0000").Replace(",", ".")
                    YLis_2 = Convert.ToDecimal(0.0R).ToString("0.0000").Replace(",", ".")
                    YLis_3 = Convert.ToDecimal(Math.Sin(AngRotacao)).ToString("0.0000").Replace(",", ".")
                ' A rotation about Z keeps axis (0,0,1) and turns the reference direction to
                ' (cos(-a), sin(-a), 0). For 90 degrees that is 0.0000, -1.0000, 0.0000, because
                ' the tiny cosine rounds to zero at four decimals.
                Case "Z"
                    XLis_1 = Convert.ToDecimal(0.0).ToString("0.0000").Replace(",", ".")
                    XLis_2 = Convert.ToDecimal(0.0).ToString("0.0000").Replace(",", ".")
                    XLis_3 = Convert.ToDecimal(1.0).ToString("0.0000").Replace(",", ".")
                    YLis_1 = Convert.ToDecimal(Math.Cos(-AngRotacao)).ToString("0.0000").Replace(",", ".")
                    YLis_2 = Convert.ToDecimal(Math.Sin(-AngRotacao)).ToString("0.0000").Replace(",", ".")
                    YLis_3 = Convert.ToDecimal(0.0).ToString("0.0000").Replace(",", ".")
            End Select
        End If
        ' Origin is checked after Trans, so when both exist the Origin offset wins and any
        ' rotation is discarded; these values carry six decimals.
        If Main.TransformMontagem.Origin IsNot Nothing Then
            XOffset = Format(Main.TransformMontagem.Origin.X, "#0.000000").Replace(",", ".")
            YOffset = Format(Main.TransformMontagem.Origin.Y, "#0.000000").Replace(",", ".")
            ZOffset = Format(Main.TransformMontagem.Origin.Z, "#0.000000").Replace(",", ".")
            XLis_1 = Convert.ToDecimal(0.0R).ToString("0.000000").Replace(",", ".")
            XLis_2 = Convert.ToDecimal(0.0R).ToString("0.000000").Replace(",", ".")
            XLis_3 = Convert.ToDecimal(1.0R).ToString("0.000000").Replace(",", ".")
            YLis_1 = Convert.ToDecimal(1.0R).ToString("0.000000").Replace(",", ".")
            YLis_2 = Convert.ToDecimal(0.0R).ToString("0.000000").Replace(",", ".")
            YLis_3 = Convert.ToDecimal(0.0R).ToString("0.000000").Replace(",", ".")
        End If
        ID += 1
        Dim ID_Aux As Integer = ID
        IDSite = String.Format("#{0}", ID_Aux)
        ' Passing Context "ifcSite" stores this placement in IDLocalPlaceament, and the building,
        ' the storey and every element then use it as their parent placement.
        IFC.Add(String.Format("#{0}=IFCSITE('{1}',{2},{3},{4},$,{5},$,$,.ELEMENT.,$,$,$,$,$);", ID_Aux, rndString(), IDOwnerHistory,
                              ReadString(InfoIFC.ifcsite), ReadString(InfoIFC.ifcsitedescription),
                              ifclocalplaceament({XOffset, YOffset, ZOffset}, {XLis_1, XLis_2, XLis_3}, {YLis_1, YLis_2, YLis_3}, "ifcSite", "$")))
    End Sub

    ''' <summary>
    ''' Writes the storey under the site placement and substitutes 'Level' and 'Level Description'
    ''' when the configured name or description is String.Empty; the name is written again as the
    ''' LongName, and the elevation is 0.
    ''' </summary>
    Private Sub ifcbuildingStorey()
        Dim Nivel = InfoIFC.ifcbuildingStorey
        If Nivel Is String.Empty Then
            Nivel = "Level"
        End If
        Dim Description = InfoIFC.ifcbuildingstoreydescription
        If Description Is String.Empty Then
            Description = "Level Description"
        End If
        ID += 1
        IDBuildingStorey = String.Format("#{0}", ID)
        IFC.Add(String.Format("#{0}=IFCBUILDINGSTOREY('{1}',{2},{3},{4},'Level 1',{5},$,{6},.ELEMENT.,0.);", ID, rndString,
                              IDOwnerHistory, ReadString(Nivel), ReadString(Description), IDLocalPlaceament, ReadString(Nivel)))
    End Sub

    ''' <summary>
    ''' Writes the building at the site placement; it needs IDOwnerHistory and IDLocalPlaceament, so
    ''' it runs after ifcproject and ifcSite.
    ''' </summary>
    Private Sub ifcbuilding()
        ID += 1
        IDBuilding = String.Format("#{0}", ID)
        IFC.Add(String.Format("#{0}=IFCBUILDING('{1}',{2},{3},{4},'',{5},$,'',.ELEMENT.,$,$,$);", ID, rndString(), IDOwnerHistory,
                              ReadString(InfoIFC.ifcbuilding), ReadString(InfoIFC.ifcbuildingdescription), IDLocalPlaceament))
    End Sub

    ''' <summary>
    ''' Writes one aggregation. IDInterno may be a single reference or a comma-joined list, and it
    ''' is wrapped in parentheses as the set of parts; an empty list gives ().
    ''' </summary>
    Private Sub ifcrelaggreates(IDPrincipal As String, IDInterno As String)
        ID += 1
        IFC.Add(String.Format("#{0}=IFCRELAGGREGATES('{1}',{2},$,$,{3},({4}));", ID, rndString(), IDOwnerHistory, IDPrincipal, IDInterno))
    End Sub

#End Region

#Region "Cria Cabeçalho do Projeto"

#Region "Subrotinas para Criar unidade do Projeto"

    ''' <summary>
    ''' Reserves the assignment number first and then creates one IFCSIUNIT per entry. For example,
    ''' with ID at 110 on entry, four entries give the assignment #111 and the units #112 to #115.
    ''' </summary>
    Function ifcUnitAssigment(listaUnit As List(Of String)) As String
        ID += 1
        Dim ID_Aux As Integer = ID
        IFC.Add(String.Format("#{0}=IFCUNITASSIGNMENT(({1}));", ID_Aux, String.Join(",", ifcUnit(listaUnit))))
        Return String.Format("#{0}", ID_Aux)
    End Function

    Function ifcUnit(listaUnit As List(Of String)) As List(Of String)
        Dim ID_Lista As New List(Of String)
        For Each unid In listaUnit
            ID += 1
            Dim ID_Aux As Integer = ID
            ID_Lista.Add(String.Format("#{0}", ID))
            IFC.Add(String.Format("#{0}=IFCSIUNIT({1});", ID, unid))
        Next
        ID_Lista = ID_Lista.ToList
        Return ID_Lista
    End Function

#End Region

#Region "Cria informação Pessoal e da Organização"

    ''' <summary>
    ''' Writes a person whose given-name field holds InfoIFC.Autor through ReadString; the
    ''' identification is '$' and the family name is empty text.
    ''' </summary>
    Function ifcperson() As String
        ID += 1
        Dim ID_Aux As Integer = ID
        IFC.Add(String.Format("#{0}=IFCPERSON($,'',{1},$,$,$,$,$);", ID, ReadString(InfoIFC.Autor)))
        Return String.Format("#{0}", ID_Aux)
    End Function

    ''' <summary>
    ''' Writes an organization with an empty name; each call creates a separate entity.
    ''' </summary>
    Function ifcorganization() As String
        ID += 1
        Dim ID_Aux As Integer = ID
        IFC.Add(String.Format("#{0}=IFCORGANIZATION($,'',$,$,$);", ID))
        Return String.Format("#{0}", ID_Aux)
    End Function

#End Region

#End Region

#Region "Geometria Básica: Points, Vectores e Eixo de Localização3D"

    ''' <summary>
    ''' Builds a placement from a point and two optional directions (the axis, then the reference
    ''' direction), and Nothing for either writes '$'. The directions are created before this
    ''' placement reserves its number, so they get lower numbers than the placement, while the point
    ''' gets a higher one.
    ''' </summary>
    Function ifcaxis2placement3d(cartesianPts() As String, direction1() As String, direction2() As String) As String
        Dim Direct_1 As String = Nothing
        Dim Direct_2 As String = Nothing
        If direction1 Is Nothing Then Direct_1 = "$" Else Direct_1 = ifcDirection(direction1)
        If direction2 Is Nothing Then Direct_2 = "$" Else Direct_2 = ifcDirection(direction2)
        ID += 1
        Dim ID_Aux As Integer = ID
        IFC.Add(String.Format("#{0}=IFCAXIS2PLACEMENT3D({1},{2},{3});", ID, ifccartesianpoint(cartesianPts), Direct_1, Direct_2))
        Return String.Format("#{0}", ID_Aux)
    End Function

    ''' <summary>
    ''' Expects at least three entries and writes them unchanged, so callers must already use '.' as
    ''' the decimal separator.
    ''' </summary>
    Function ifcDirection(direction() As String) As String
        ' -----------------------------------------------------------------------------------------------
        ' Name:            IFC_DIRECTION 
        ' Attributes:      - DIRECTIONRATIOS: (3) Reais
        ' US:              Sem Unidade - Adimensional
        ' Description:     Utilizada para orientar entidades como vetores, sistema de referência e etc...
        If IsNothing(direction) Then Return "$"
        ID += 1
        Dim ID_Aux As Integer = ID
        IFC.Add(String.Format("#{0}=IFCDIRECTION(({1},{2},{3}));", ID_Aux, direction(0), direction(1), direction(2)))
        Return String.Format("#{0}", ID_Aux)
    End Function

    ''' <summary>
    ''' Replaces ',' with '.' in each of the first three entries; a Nothing array gives '$' and uses
    ''' no number.
    ''' </summary>
    Function ifccartesianpoint(cartesianPts() As String) As String
        ' -----------------------------------------------------------------------------------------------
        ' Name:            IFC_CARTESIANPOINT
        ' Attributes:      - COORDINATES: (3) Reais
        ' US:              Default Revit - mm
        ' Description:     Entidade com a função de criar um ponto com coordenadas cartesiana.
        If IsNothing(cartesianPts) Then Return "$"
        ID += 1
        Dim ID_Aux As Integer = ID
        IFC.Add(String.Format("#{0}=IFCCARTESIANPOINT(({1},{2},{3}));", ID, cartesianPts(0).Replace(",", "."),
                              cartesianPts(1).Replace(",", "."), cartesianPts(2).Replace(",", ".")))
        Return String.Format("#{0}", ID_Aux)
    End Function

    ''' <summary>
    ''' Reserves the placement number before the axis placement is built. IDRelativo '$' means no
    ''' parent placement. Context "ifcSite" is the one value that also records the result in
    ''' IDLocalPlaceament, and ifcSite is the only caller in this class that passes it.
    ''' </summary>
    Function ifclocalplaceament(cartesiansPts() As String, direction1() As String, direction2() As String, Optional Context As String = Nothing, Optional IDRelativo As String = "$") As String
        ' -----------------------------------------------------------------------------------------------
        ' Name:            IFC_LOCALOCAL_PLACEAMENT
        ' Attributes:      - RELATIVE_PLACEMENT: Localização do Posicionamento Global
        '                    - IFC_AXIS2PLACEMENT3D: Estabelece o eixo de localização
        ' US:              Default Revit - mm
        ' Description:     Estabelece os eixos de Localização
        ID += 1
        Dim ID_Aux As Integer = ID
        IFC.Add(String.Format("#{0}=IFCLOCALPLACEMENT({1},{2});", ID, IDRelativo, ifcaxis2placement3d(cartesiansPts, direction1, direction2)))
        If Context = "ifcSite" Then IDLocalPlaceament = String.Format("#{0}", ID_Aux)
        Return String.Format("#{0}", ID_Aux)
    End Function

#Region "Produto das Ocorrencias"

    ''' <summary>
    ''' Writes one element for a leaf occurrence, with its placement, its shape and optional
    ''' property and material links. The entity type comes from lstElementos when an entry matches
    ''' the occurrence Name and has a non-empty IFCElement; otherwise it is IFCBUILDINGELEMENTPROXY.
    ''' The placement is relative to the site placement.
    ''' </summary>
    Function ifcbuildingelementproxy(Ocorrencia As InfoModelo3d.ClasseOcorrencia) As String
        ' -----------------------------------------------------------------------------------------------
        ' Name:            IfcBuildingElementProxy
        ' Attributes:      - GLOBALID: Identificador GUID
        '                    - OWNERHISTORY: Identificador da Propriedade de Posse
        '                    - OBJECTYPE: Tipo do objeto a ser construído
        '                    - NAME: Nome do proxy
        '                    - PLACEMENTRELTO: Localização Relativa
        '                    - PRODUCTDEFINITIONSHAPE: Identificar do Produto que identifica a representação do arquivo
        '                    - TAG: Tag
        ' US:               N/A
        ' Description:     Entidade que representa o produto da ocorrência

        ID += 1
        Dim ID_Aux As Integer = ID
        Dim _IfcType As String = "IFCBUILDINGELEMENTPROXY"

        'Condição para selecionar wall and windows object typer for other entities
        Dim prod = lstElementos.Find(Function(x) x.Name.Equals(Ocorrencia.Name))
        If prod IsNot Nothing AndAlso prod.IFCElement <> "" Then
            _IfcType = prod.IFCElement
        Else
            Debug.Print("Aqui")
        End If
        Dim lis1X As String
        Dim lis1Y As String
        Dim lis1Z As String
        Dim lis2X As String
        Dim lis2Y As String
        Dim lis2Z As String

        Dim Coor_X As String
        Dim Coor_Y As String
        Dim Coor_Z As String

        ' For Assembly export every element sits at the site placement with identity directions;
        ' otherwise the occurrence's origin is used, with VetorZ as the axis and VetorX as the
        ' reference direction.
        If ClassConfig.ExportDef = ClassConfigExport.ExportDefinition.Assembly Then
            lis1X = Format(0, "0.000000").Replace(",", ".")
            lis1Y = Format(0, "0.000000").Replace(",", ".")
            lis1Z = Format(1, "0.000000").Replace(",", ".")
            lis2X = Format(1, "0.000000").Replace(",", ".")
            lis2Y = Format(0, "0.000000").Replace(",", ".")
            lis2Z = Format(0, "0.000000").Replace(",", ".")
            Coor_X = Format(0, "0.0000").Replace(",", ".")
            Coor_Y = Format(0, "0.0000").Replace(",", ".")
            Coor_Z = Format(0, "0.0000").Replace(",", ".")
        Else
            lis1X = Format(Ocorrencia.Origem.VetorZ(0), "0.000000").Replace(",", ".")
            lis1Y = Format(Ocorrencia.Origem.VetorZ(1), "0.000000").Replace(",", ".")
            lis1Z = Format(Ocorrencia.Origem.VetorZ(2), "0.000000").Replace(",", ".")
            lis2X = Format(Ocorrencia.Origem.VetorX(0), "0.000000").Replace(",", ".")
            lis2Y = Format(Ocorrencia.Origem.VetorX(1), "0.000000").Replace(",", ".")
            lis2Z = Format(Ocorrencia.Origem.VetorX(2), "0.000000").Replace(",", ".")
            Coor_X = Format(Ocorrencia.Origem.X, "0.0000").Replace(",", ".")
            Coor_Y = Format(Ocorrencia.Origem.Y, "0.0000").Replace(",", ".")
            Coor_Z = Format(Ocorrencia.Origem.Z, "0.0000").Replace(",", ".")
        End If
        Dim Location() As String = {Coor_X, Coor_Y, Coor_Z}
        Dim Lis_1() As String = {lis1X, lis1Y, lis1Z}
        Dim Lis_2() As String = {lis2X, lis2Y, lis2Z}

        ' Name and Description come from GetNameDisplay, and ObjectType, Tag and the last
        ' attribute are '$'. The placement and the shape are built during formatting, so they come
        ' after this element in the numbering.
        IFC.Add(String.Format("#{0}={1}('{2}',{3},{4},{5},$,{6},{7},$,$);", ID, _IfcType.ToUpper, rndString, IDOwnerHistory,
                              GetNameDisplay(Ocorrencia, "Name"), GetNameDisplay(Ocorrencia, "DisplayName"), ifclocalplaceament(Location, Lis_1, Lis_2, Nothing, IDLocalPlaceament),
                              ifcproductdefinitionshape(Ocorrencia)))

        'Define as ocorrências
        Dim UnID As Object = Nothing
        ' A substitute occurrence uses its parent's UnicID, so it shares the property set that was
        ' created for the parent.
        If Ocorrencia.IsSubstitute Then
            UnID = Ocorrencia.ParentOccurrence.UnicID
        Else
            UnID = Ocorrencia.UnicID
        End If

        Dim Prop = ListaGeralPropriedades.Find(Function(x) x.ID.Equals(UnID))
        If Prop IsNot Nothing Then
            ' ID_Aux is passed as a bare number, and ifcRelDefinesByProperties adds the '#'.
            ifcRelDefinesByProperties(ID_Aux, Prop.Index)
        End If

        ' Material relations are written only when ModuleGeral.IncluirMaterial is set.
        If ModuleGeral.IncluirMaterial Then
            ifcRelAssociatesMaterial(ID_Aux, Ocorrencia)
        End If
        Return String.Format("#{0}", ID_Aux)
    End Function

    ''' <summary>
    ''' Writes an assembly with no placement or shape of its own; the caller links its parts through
    ''' ifcrelaggreates. Properties are looked up by the assembly's own UnicID, and substitutes get
    ''' no special handling here.
    ''' </summary>
    Function ifcElementAssembly(Ocorrencia As InfoModelo3d.ClasseOcorrencia) As String
        ' -----------------------------------------------------------------------------------------------
        ' Name:            IFC_ELEMENT_ASSEMBLY
        ' Attributes:      - GLOBALID: Identificador GUID
        '                    - OWNERHISTORY: Identificador da Propriedade de Posse
        '                    - OBJECTYPE: Tipo do objeto a ser construído
        '                    - NAME: Nome do proxy
        ' US:               N/A
        ' Description:     Elemento que tem a função de agrupar um produto a outro.    

        ID += 1
        Dim ID_Aux As Integer = ID

        IFC.Add(String.Format("#{0}=IFCELEMENTASSEMBLY('{1}',{2},{3},{4},$,$,$,$,.NOTDEFINED.,.ACCESSORY_ASSEMBLY.);", ID_Aux, rndString,
                              IDOwnerHistory, GetNameDisplay(Ocorrencia, "Name"), GetNameDisplay(Ocorrencia, "DisplayName")))

        Dim Prop = ListaGeralPropriedades.Find(Function(x) x.ID.Equals(Ocorrencia.UnicID))
        If Prop IsNot Nothing Then
            ifcRelDefinesByProperties(ID_Aux, Prop.Index)
        End If

        Return String.Format("#{0}", ID_Aux)
    End Function

    ''' <summary>
    ''' Always takes the mapped path: a shape representation holds a mapped item, whose
    ''' representation map carries the Brep representation and is placed by an operator at the
    ''' origin with scale 1.
    ''' </summary>
    Function ifcproductdefinitionshape(Ocorrecia As InfoModelo3d.ClasseOcorrencia) As String
        ' ------------------------------------------------------------------------------------------------
        ' Name:            IFC_PRODUCT_DEFINITION_SHAPE
        ' Description:     Entidade que estabelece a definição da forma do objeto.
        ID += 1
        Dim ID_Aux As Integer = ID
        IFC.Add(String.Format("#{0}=IFCPRODUCTDEFINITIONSHAPE($,$,({1}));", ID, ifcshaperepresentation(Ocorrecia.Geometria.ListSolids, "MappedRepresentation")))
        Return String.Format("#{0}", ID_Aux)
    End Function

    ''' <summary>
    ''' The "Brep" context builds one solid per entry according to InfoIFC.FormatoIFC: faceted breps
    ''' for ifc2x3 and triangulated face sets for ifc4, while any other format adds nothing and
    ''' writes an empty item list. Any other context writes a mapped representation that wraps the
    ''' same solids.
    ''' </summary>
    Function ifcshaperepresentation(ListSolid3D As List(Of InfoModelo3d.Solids3d), Optional Context As String = "Brep") As String
        ' -----------------------------------------------------------------------------------------------
        ' Name:            IfcShapeRepresentation 
        ' Description:     Entidade que descreve as geometrias.
        Dim ID_Aux As Integer
        If Context = "Brep" Then
            ID += 1
            ID_Aux = ID
            Dim lstSolidos As New List(Of String)
            For Each solid In ListSolid3D
                Select Case InfoIFC.FormatoIFC
                    Case IFCFormtTypeEnum.ifc2x3
                        lstSolidos.Add(ifcfacetbrep(solid))
                    Case IFCFormtTypeEnum.ifc4
                        lstSolidos.Add(ifcTriangularFacedSet(solid))
                End Select
            Next
            ' The subcontext is created as a format argument after the solids exist, so each
            ' representation gets its own subcontext entity.
            IFC.Add(String.Format("#{0}=IFCSHAPEREPRESENTATION({1},'Body','Brep',({2}));", ID_Aux, IfcGeometricRepresentationSubContext(),
                   String.Join(",", lstSolidos)))
            Return String.Format("#{0}", ID_Aux)
        Else
            ID += 1
            ID_Aux = ID
            IFC.Add(String.Format("#{0}=IFCSHAPEREPRESENTATION({1},'Body','MappedRepresentation',({2}));", ID_Aux, IfcGeometricRepresentationSubContext(),
                   IfcMappedItem(ListSolid3D)))
            Return String.Format("#{0}", ID_Aux)
        End If
    End Function

    ''' <summary>
    ''' Builds the representation map first and the transformation operator second, both while this
    ''' line is formatted.
    ''' </summary>
    Function IfcMappedItem(ListSolid3D As List(Of InfoModelo3d.Solids3d)) As String
        ID += 1
        Dim ID_Aux As Integer = ID
        IFC.Add(String.Format("#{0}=IFCMAPPEDITEM({1},{2});", ID, IfcRepresentationMap(ListSolid3D), IfcCartesianTransformationOperator3D()))
        Return String.Format("#{0}", ID_Aux)
    End Function

    ''' <summary>
    ''' The map's origin placement has no directions ('$'), and its representation uses the "Brep"
    ''' context.
    ''' </summary>
    Function IfcRepresentationMap(ListSolid3D As List(Of InfoModelo3d.Solids3d)) As String
        ' Name:            IfcRepresentationMap
        ' Attributes:      
        ' Description:     Aux to place shape representation
        ID += 1
        Dim ID_Aux As Integer = ID
        IFC.Add(String.Format("#{0}=IFCREPRESENTATIONMAP({1},{2});", ID, ifcaxis2placement3d({"0.0", "0.0", "0.0"}, Nothing, Nothing), ifcshaperepresentation(ListSolid3D, "Brep")))
        Return String.Format("#{0}", ID_Aux)
    End Function

    ''' <summary>
    ''' With scale 1. and no axes, the mapped geometry is used as it is at the origin.
    ''' </summary>
    Function IfcCartesianTransformationOperator3D() As String
        ' Name:            IfcCartesianTransformationOperator3D
        ' Attributes:      
        ' Description:     Aux to place shape representation
        ID += 1
        Dim ID_Aux As Integer = ID
        IFC.Add(String.Format("#{0}=IFCCARTESIANTRANSFORMATIONOPERATOR3D($,$,{1},1.,$);", ID, ifccartesianpoint({"0.0", "0.0", "0.0"})))
        Return String.Format("#{0}", ID_Aux)
    End Function

    ''' <summary>
    ''' Groups the flat index list into triples and the flat coordinate list into points scaled by
    ''' 10; for example, coordinates 0.5, 2 and 3.5 become 5, 20 and 35 before FormatComPonto. Both
    ''' counts should be multiples of three because each step reads i+1 and i+2. Indices are written
    ''' as given; ifcclosedshell subtracts 1 from the same values, so they are 1-based.
    ''' </summary>
    Function ifcTriangularFacedSet(Modelo3D As InfoModelo3d.Solids3d) As String
        ' -----------------------------------------------------------------------------------------------
        ' Name:            IfcTriangularFacedSet 
        ' Attributes:      
        ' Description:     Inventor Solids normaly works with triangular faces. 
        '                  To optimize the process, it is used this feature to read the triangular faces.
        '                  This implementation works only for IFC4
        Dim Indices As New List(Of String)
        For i As Integer = 0 To Modelo3D.Indices.Count - 1 Step 3
            Indices.Add(String.Format("({0},{1},{2})", Modelo3D.Indices(i), Modelo3D.Indices(i + 1), Modelo3D.Indices(i + 2)))
        Next
        Dim ListaCoordenadas As New List(Of String)
        For i As Integer = 0 To Modelo3D.Coordenadas.Count - 1 Step 3
            Dim Coord_X = FormatComPonto(Modelo3D.Coordenadas(i + 0) * 10)
            Dim Coord_Y = FormatComPonto(Modelo3D.Coordenadas(i + 1) * 10)
            Dim Coord_Z = FormatComPonto(Modelo3D.Coordenadas(i + 2) * 10)
            ListaCoordenadas.Add(String.Format("({0},{1},{2})", Coord_X, Coord_Y, Coord_Z))
        Next
        ID += 1
        Dim ID_Aux As Integer = ID
        ' Closed is .T., and the normals and the normal index are '$'; the styled item is written
        ' afterwards and points at this set by its number.
        IFC.Add(String.Format("#{0}=IFCTRIANGULATEDFACESET({1},$,.T.,({2}),$);", ID, ifcCartesianPointList3D(ListaCoordenadas), String.Join(",", Indices)))
        ifcstyleditem(ID_Aux, Modelo3D.CorModelo)
        Return String.Format("#{0}", ID_Aux)
    End Function

    ''' <summary>
    ''' Wraps all points in one list entity and returns its reference.
    ''' </summary>
    Function ifcCartesianPointList3D(ListaCoordenadas As List(Of String)) As String
        ID += 1
        Dim ID_Aux As Integer = ID
        IFC.Add(String.Format("#{0}=IFCCARTESIANPOINTLIST3D(({1}));", ID_Aux, String.Join(",", ListaCoordenadas)))
        Return String.Format("#{0}", ID_Aux)
    End Function

    Sub ifcIndexColourMap(Documento As InfoModelo3d.ClasseModelo3D, idIfcTriangular As String)

    End Sub

    ''' <summary>
    ''' Writes a colour list entity from an already formatted list of RGB tuples.
    ''' </summary>
    Function ifcColourRGBList(ListaRGB As String) As String
        'ifc4-collection-definitions.html
        ID += 1
        Dim ID_Aux As Integer = ID
        IFC.Add(String.Format("#{0}=IFCCOLOURRGBLIST(({1}));", ID_Aux, ListaRGB))
        Return ID_Aux
    End Function
#End Region

#Region "ifcPolygonalFaceSet"

    ''' <summary>
    ''' Polygonal alternative to ifcTriangularFacedSet: each index triple becomes its own
    ''' IFCINDEXEDPOLYGONALFACE entity, and coordinates are scaled by 10 and written with two
    ''' decimals, so 1.25 becomes 12.50.
    ''' </summary>
    Function ifcPolygonalFaceSet(Modelo3D As InfoModelo3d.Solids3d) As String

        'Indices
        Dim lista_Indices As New List(Of String)
        For i As Integer = 0 To Modelo3D.Indices.Count - 1 Step 3
            ' The face entities are created before this set reserves its number, so they come
            ' before it in the sorted output.
            lista_Indices.Add(ifcIndexPolygonalFace({Modelo3D.Indices(i + 0), Modelo3D.Indices(i + 1), Modelo3D.Indices(i + 2)}.ToList))
        Next

        'Coordenadas
        Dim lista_coordenadas As New List(Of String)
        For i As Integer = 0 To Modelo3D.Coordenadas.Count - 1 Step 3
            Dim Coord_X = Format(Modelo3D.Coordenadas(i + 0) * 10, "0.00").Replace(",", ".")
            Dim Coord_Y = Format(Modelo3D.Coordenadas(i + 1) * 10, "0.00").Replace(",", ".")
            Dim Coord_Z = Format(Modelo3D.Coordenadas(i + 2) * 10, "0.00").Replace(",", ".")
            lista_coordenadas.Add(String.Format("({0},{1},{2})", Coord_X, Coord_Y, Coord_Z))
        Next

        ID += 1
        Dim ID_Aux As Integer = ID

        IFC.Add(String.Format("#{0}=IFCPOLYGONALFACESET({1},.T.,({2}),$);", ID, ifcCartesianPointList3D(lista_coordenadas), String.Join(",", lista_Indices)))
        ifcstyleditem(ID_Aux, Modelo3D.CorModelo)
        Return String.Format("#{0}", ID_Aux)
    End Function

    Function ifcIndexPolygonalFace(Indices As List(Of Integer)) As String
        ID += 1
        Dim ID_Aux As Integer = ID
        IFC.Add(String.Format("#{0}=IFCINDEXEDPOLYGONALFACE(({1}));", ID, String.Join(Of Integer)(",", Indices)))
        Return String.Format("#{0}", ID_Aux)
    End Function

#End Region

#End Region

#Region "ifcFacetedBrep"

    ''' <summary>
    ''' A faceted brep around one closed shell; the colour style is attached after the brep line is
    ''' added.
    ''' </summary>
    Function ifcfacetbrep(Modelo3D As InfoModelo3d.Solids3d) As String
        ID += 1
        Dim ID_Aux As Integer = ID
        '#38 = IFCFACETEDBREP(#35);
        IFC.Add(String.Format("#{0}=IFCFACETEDBREP({1});", ID, ifcclosedshell(Modelo3D)))
        ifcstyleditem(ID_Aux, Modelo3D.CorModelo)
        Return String.Format("#{0}", ID_Aux)
    End Function

    ''' <summary>
    ''' Reserves the shell number and then writes every triangle as a face with its own cartesian
    ''' points, so a vertex shared by several triangles is written once per face. Vertex strings are
    ''' 'x,y,z' with each value scaled by 10, and the index triple (1,2,3) picks coordenadas(0), (1)
    ''' and (2). ifcpolyloop splits these strings on ',', so the formatted values must not contain a
    ''' comma.
    ''' </summary>
    Function ifcclosedshell(Modelo3D As InfoModelo3d.Solids3d) As String
        ID += 1
        Dim ID_Aux As Integer = ID
        Dim faces As New List(Of String)

        Dim coordenadas As New List(Of String)
        For i As Integer = 0 To Modelo3D.Coordenadas.Count - 1 Step 3
            coordenadas.Add(String.Format("{0},{1},{2}", FormatComPonto(Modelo3D.Coordenadas(i + 0) * 10),
                                          FormatComPonto(Modelo3D.Coordenadas(i + 1) * 10),
                                          FormatComPonto(Modelo3D.Coordenadas(i + 2) * 10)))
        Next

        For i As Integer = 0 To Modelo3D.Indices.Count - 1 Step 3
            Dim face As New List(Of String)
            face.Add(coordenadas(Modelo3D.Indices(i + 0) - 1))
            face.Add(coordenadas(Modelo3D.Indices(i + 1) - 1))
            face.Add(coordenadas(Modelo3D.Indices(i + 2) - 1))
            faces.Add(ifcface(face))
        Next

        IFC.Add(String.Format("#{0}=IFCCLOSEDSHELL(({1}));", ID_Aux, String.Join(",", faces)))
        Return String.Format("#{0}", ID_Aux)
    End Function

    ''' <summary>
    ''' A face with a single outer bound.
    ''' </summary>
    Function ifcface(Coordenadas As List(Of String)) As String
        ID += 1
        Dim ID_Aux As Integer = ID
        IFC.Add(String.Format("#{0}=IFCFACE(({1}));", ID, ifcfaceouterbound(Coordenadas)))
        Return String.Format("#{0}", ID_Aux)
    End Function

    ''' <summary>
    ''' Orientation .T. keeps the loop's point order as given.
    ''' </summary>
    Function ifcfaceouterbound(Coordenadas As List(Of String)) As String
        ID += 1
        Dim ID_Aux As Integer = ID
        IFC.Add(String.Format("#{0}=IFCFACEOUTERBOUND({1},.T.);", ID, ifcpolyloop(Coordenadas)))
        Return String.Format("#{0}", ID_Aux)
    End Function

    ''' <summary>
    ''' Rebuilds one point per 'x,y,z' string by splitting on ','; points are created in input
    ''' order, so the loop follows the triangle's index order.
    ''' </summary>
    Function ifcpolyloop(Coordenadas As List(Of String)) As String
        ID += 1
        Dim ID_Aux As Integer = ID
        Dim PointCoor As New List(Of String)
        For Each coord In Coordenadas
            PointCoor.Add(ifccartesianpoint({coord.Split(","c)(0), coord.Split(","c)(1), coord.Split(","c)(2)}))
        Next
        IFC.Add(String.Format("#{0}=IFCPOLYLOOP(({1}));", ID_Aux, String.Join(",", PointCoor)))
        Return String.Format("#{0}", ID_Aux)
    End Function

#End Region

#Region "IFCSURFACESTYLE"

    ''' <summary>
    ''' Attaches a style to the geometry numbered IDModelo through a chain of style assignment,
    ''' surface style, rendering and RGB colour. Each call creates new entities, so an identical
    ''' colour is written again for every solid.
    ''' </summary>
    Private Sub ifcstyleditem(IDModelo As Integer, InfoCor As InfoModelo3d.CorObjeto)
        ID += 1
        Dim ID_Aux As Integer = ID
        '#38= IFCSTYLEDITEM(#36, #37, $);
        IFC.Add(String.Format("#{0}=IFCSTYLEDITEM(#{1},({2}),$);", ID, IDModelo, ifcpresentationstyleassingnment(InfoCor)))
    End Sub

    Function ifcpresentationstyleassingnment(InfoCor As InfoModelo3d.CorObjeto) As String
        '#28= IFCPRESENTATIONSTYLEASSIGNMENT    Fonte:IFC4
        ID += 1
        Dim ID_Aux As Integer = ID
        '#19 = IFCPRESENTATIONSTYLEASSIGNMENT((#17));
        IFC.Add(String.Format("#{0}=IFCPRESENTATIONSTYLEASSIGNMENT(({1}));", ID, ifcsurfacestyle(InfoCor)))
        Return String.Format("#{0}", ID_Aux)
    End Function

    Function ifcsurfacestyle(InfoCor As InfoModelo3d.CorObjeto) As String
        '#27=IFCSURFACESTYLE($,.BOTH.,(#38,#51));   Fonte:IFC4
        ID += 1
        Dim ID_Aux As Integer = ID
        '#18 = IFCSURFACESTYLE('', .BOTH., (#16));
        Dim NomeCor As String = ""
        ' The surface style gets a name only when materials are included; otherwise ReadString("")
        ' writes ''.
        If ModuleGeral.IncluirMaterial Then
            NomeCor = InfoCor.NomeCor
        End If
        IFC.Add(String.Format("#{0}=IFCSURFACESTYLE({1},.BOTH.,({2}));", ID, ReadString(NomeCor), ifcsurfacestylerendering(InfoCor)))
        Return String.Format("#{0}", ID_Aux)
    End Function

    ''' <summary>
    ''' The transparency position takes InfoCor.Opacidade with one decimal, so 1 becomes 1.0; the
    ''' other colours are '$', and the fixed ratio 0.5 and exponent 0. follow.
    ''' </summary>
    Function ifcsurfacestylerendering(InfoCor As InfoModelo3d.CorObjeto) As String
        '#26=IFCSURFACESTYLERENDERING(#22,$,$,$,#23,$,IFCNORMALISEDRATIOMEASURE(0.5),IFCSPECULAREXPONENT(1.),.NOTDEFINED.);   Fonte:IFC4
        ID += 1
        Dim ID_Aux As Integer = ID
        '#16= IFCSURFACESTYLERENDERING(#14, $, $, $, $, $, IFCNORMALISEDRATIOMEASURE(0.), IFCSPECULAREXPONENT(0.), .NOTDEFINED.);
        IFC.Add(String.Format("#{0}=IFCSURFACESTYLERENDERING({1},{2},$,$,$,$,IFCNORMALISEDRATIOMEASURE(0.5),IFCSPECULAREXPONENT(0.),.NOTDEFINED.);", ID,
            ifccolourrgb(InfoCor), Convert.ToDecimal(InfoCor.Opacidade).ToString("0.0").Replace(",", ".")))
        Return String.Format("#{0}", ID_Aux)
    End Function

    ''' <summary>
    ''' R, G and B are written with default number formatting after the colour name, which comes
    ''' from ReadString.
    ''' </summary>
    Function ifccolourrgb(InfoCor As InfoModelo3d.CorObjeto) As String
        '#48= IFCCOLOURRGB('Components', 0.9411, 0.9059, 0.8862);    Fonte:IFC4
        ' #14 = IFCCOLOURRGB('', 0.0000, 0.0000, 0.0000);
        ID += 1
        Dim ID_Aux As Integer = ID
        'Definir Nome da Cor
        IFC.Add(String.Format("#{0}=IFCCOLOURRGB({1},{2},{3},{4});", ID_Aux, ReadString(InfoCor.NomeCor), InfoCor.R, InfoCor.G, InfoCor.B))
        Return String.Format("#{0}", ID_Aux)
    End Function

#End Region

#Region "Relação entre Proxy e building"

    ''' <summary>
    ''' Lists the top-level references as contents of IDConteudo. It takes the number ID + 1 without
    ''' advancing ID; this is the last entity written before sorting, so no later line reuses that
    ''' number. The join reads the ListaProxy field, which is the list the constructor passes in.
    ''' </summary>
    Private Sub ifcrelcontainedinspatialstructure(ListaProxys As List(Of String), IDConteudo As String)
        IFC.Add(String.Format("#{0}=IFCRELCONTAINEDINSPATIALSTRUCTURE('{1}',{2},'Physical model',$,({3}),{4});", ID + 1, rndString, IDOwnerHistory, String.Join(",", ListaProxy), IDConteudo))
    End Sub

#End Region

#Region "Criação de Propriedades"

    ''' <summary>
    ''' idProxy is a bare number and gets a '#' prefix, while idProp is already a '#n' reference
    ''' from ifcPropertySet.
    ''' </summary>
    Private Sub ifcRelDefinesByProperties(idProxy As String, idProp As String)
        ID += 1
        Dim ID_Aux As Integer = ID
        IFC.Add(String.Format("#{0}=IFCRELDEFINESBYPROPERTIES('{1}',{2},$,$,(#{3}),{4});", ID_Aux, rndString, IDOwnerHistory, idProxy, idProp))
    End Sub

    ''' <summary>
    ''' Reserves the set's number, writes the value entities while formatting, and names the set
    ''' with Main.NomeAbaPropriedades; the returned '#n' is what ListaGeralPropriedades stores.
    ''' </summary>
    Private Function ifcPropertySet(Propriedades As List(Of PropriedadeArquivos.ClassePropriedadeArquivos)) As String
        ID += 1
        Dim ID_Aux As Integer = ID
        IFC.Add(String.Format("#{0}=IFCPROPERTYSET('{1}',{2},{3},$,({4}));", ID_Aux, rndString, IDOwnerHistory, ReadString(Main.NomeAbaPropriedades),
                              String.Join(",", {ifcPropertySingleValue(Propriedades)})))
        Return String.Format("#{0}", ID_Aux)
    End Function

    ''' <summary>
    ''' Writes one IFCPROPERTYSINGLEVALUE per property in input order and returns their references
    ''' joined by commas.
    ''' </summary>
    Private Function ifcPropertySingleValue(Propriedades As List(Of PropriedadeArquivos.ClassePropriedadeArquivos)) As String
        Dim ListaID As New List(Of String)
        For Each Propr In Propriedades
            ID += 1
            Dim ID_Aux As Integer = ID
            IFC.Add(String.Format("#{0}=IFCPROPERTYSINGLEVALUE({1});", ID_Aux, LeituraPropriedadesModelo(Propr)))
            ListaID.Add(String.Format("#{0}", ID_Aux))
        Next
        Return String.Join(",", ListaID)
    End Function

    ''' <summary>
    ''' Chooses the name and the measure type. The altered name replaces the default one when the
    ''' raw values differ, and both go through ConvertHexToChars. Mass, volume and area are divided
    ''' by 1000, 1000000 and 10000 and written with five decimals, so a mass of 2500 becomes
    ''' IFCMASSMEASURE(2.50000). Text, date and any other type become IFCLABEL.
    ''' </summary>
    Private Function LeituraPropriedadesModelo(ClasseProp As PropriedadeArquivos.ClassePropriedadeArquivos) As String
        ' ------------------------------------------------------------------------------------------------   
        ' Description:     Lê as propriedades e cria strings com as propriedades para IFC baseado no elemento IfcPropertySingleValue 
        Dim infoPropriedades As String = Nothing
        Try
            Dim Propriedade = ConvertHexToChars(ClasseProp.PropriedadeDefaut)
            Dim Valor = ConvertHexToChars(ClasseProp.Valor)
            'Valida Proprides estão no modo "Alterado= Usuário"
            If Not ClasseProp.PropriedadeDefaut = ClasseProp.PropriedadeAlterada Then
                Propriedade = ConvertHexToChars(ClasseProp.PropriedadeAlterada)
            End If
            Select Case ClasseProp.TipoPropriedade
                Case Main.tiposUnidadesEnum.Massa
                    infoPropriedades = String.Format("'{0}',$,IFCMASSMEASURE({1}),$", Propriedade,
                                                     Convert.ToDecimal(CDbl(Valor) / 1000).ToString("0.00000").ToString.Replace(",", "."))
                Case Main.tiposUnidadesEnum.Volume
                    infoPropriedades = String.Format("'{0}',$,IFCVOLUMEMEASURE({1}),$", Propriedade,
                                                     Convert.ToDecimal(CDbl(Valor) / 1000000).ToString("0.00000").ToString.Replace(",", "."))
                Case Main.tiposUnidadesEnum.Area
                    infoPropriedades = String.Format("'{0}',$,IFCAREAMEASURE({1}),$", Propriedade,
                                                     Convert.ToDecimal(CDbl(Valor) / 10000).ToString("0.00000").ToString.Replace(",", "."))
                Case Main.tiposUnidadesEnum.Comprimento
                    ' Length values go through converterValorProp and convertStr instead of a
                    ' fixed divisor.
                    infoPropriedades = (String.Format("'{0}',$,IFCLENGTHMEASURE({1}),$", Propriedade, convertStr(converterValorProp(Propriedade, Valor))))
                Case Main.tiposUnidadesEnum.Texto
                    infoPropriedades = String.Format("'{0}',$,IFCLABEL('{1}'),$", Propriedade, Valor)
                Case Main.tiposUnidadesEnum.Data
                    infoPropriedades = String.Format("'{0}',$,IFCLABEL('{1}'),$", Propriedade, Valor)
                Case Else
                    infoPropriedades = String.Format("'{0}',$,IFCLABEL('{1}'),$", Propriedade, Valor)
            End Select
        Catch ex As Exception
            ' A measure whose value is not a number is written as text, so no empty entity is left.
            infoPropriedades = String.Format("{0},$,IFCLABEL({1}),$", ReadString(ClasseProp.PropriedadeAlterada), ReadString(ClasseProp.Valor))
        End Try
        Return infoPropriedades
    End Function
#End Region


    Private Sub ifcRelAssociatesMaterial(idProxy As String, ClasseDoc As InfoModelo3d.ClasseOcorrencia)
        ID += 1
        Dim ID_Aux As Integer = ID
        '#67=IFCRELASSOCIATESMATERIAL('3f1XZ6S4yWEOguyChx1XBN',#13,$,$,(#49),#56);
        IFC.Add(String.Format("#{0}=IFCRELASSOCIATESMATERIAL('{1}',{2},$,$,(#{3}),{4});", ID_Aux, rndString, IDOwnerHistory, idProxy, ifcMaterialLayerSet(ClasseDoc)))
    End Sub

#Region "Cria Camadas de Material"

    Private Function ifcMaterialLayerSet(ClasseDoc As InfoModelo3d.ClasseOcorrencia) As String
        '#56= IFCMATERIALLAYERSET    Fonte:IFC4
        ID += 1
        Dim ID_Aux As Integer = ID
        '#48=IFCMATERIALLAYERSET((#41),'Masonry - Brick on CMU',$);
        IFC.Add(String.Format("#{0}=IFCMATERIALLAYERSET(({1}),{2},$);", ID, ifcMaterialLayer(ClasseDoc), ReadString(ClasseDoc.InfoMaterial.NomeMaterial)))
        Return String.Format("#{0}", ID_Aux)
    End Function

    Private Function ifcMaterialLayer(ClasseDoc As InfoModelo3d.ClasseOcorrencia) As String
        '#49= IFCMATERIALLAYER(#50, 10000.0, $);    Fonte:IFC4
        ID += 1
        Dim ID_Aux As Integer = ID
        '#41=IFCMATERIALLAYER(#17,0.3048,$,'Plywood','Plywood Layer [1]','Layers',$),	Fonte:IFC4
        IFC.Add(String.Format("#{0}=IFCMATERIALLAYER({1},{2},$,{3},{4},{5},$);", ID, ifcMaterial(ClasseDoc), ClasseDoc.InfoMaterial.Espessura,
                                                    ReadString(ClasseDoc.InfoMaterial.NomeMaterial), ReadString(ClasseDoc.InfoMaterial.NomeAparencia), ReadString(ClasseDoc.InfoMaterial.NomeCategoria)))
        Return String.Format("#{0}", ID_Aux)
    End Function

    Private Function ifcMaterial(ClasseDoc As InfoModelo3d.ClasseOcorrencia) As String
        '#50= IFCMATERIAL('Product Summary');   Fonte:IFC4
        Dim NomeMaterial = "$"
        If Not ClasseDoc.InfoMaterial Is Nothing Then
            NomeMaterial = ClasseDoc.InfoMaterial.NomeMaterial
        End If
        ID += 1
        Dim ID_Aux As Integer = ID
        '#26=IFCMATERIAL('Plywood');    Fonte:IFC4
        IFC.Add(String.Format("#{0}=IFCMATERIAL({1});", ID_Aux, ReadString(NomeMaterial)))
        Return String.Format("#{0}", ID_Aux)
    End Function

#End Region

#Region "Cria Cabeçalho"

    ''' <summary>
    ''' Runs after sorting and inserts the STEP header and the DATA opener at indices 0 to 7 in
    ''' order. This includes a FILE_NAME with the current time and the author, and a FILE_SCHEMA
    ''' taken from the format's Description with its spaces removed.
    ''' </summary>
    Private Sub Header()
        'Insere o cabeçalho antes de "DATA"
        IFC.Insert(0, "ISO-10303-21;")
        IFC.Insert(1, "HEADER;")
        IFC.Insert(2, "FILE_DESCRIPTION(('ViewDefinition [CoordinationView]','ExchangeRequirement []'),'2;1');")
        IFC.Insert(3, String.Format("FILE_NAME({0}, '{1}', ({2}), ('buildingSMART International'), 'Export IFC - {3}', 'galriVo Tecnologia', {4});",
                                    ReadString(InfoIFC.NomeArquivo), Now, ReadString(InfoIFC.Autor), InfoIFC.VersaoApp, ReadString(InfoIFC.Autor)))
        IFC.Insert(4, String.Format("FILE_SCHEMA(('{0}'));", GetDescription(InfoIFC.FormatoIFC).Replace(" ", "")))
        IFC.Insert(5, "ENDSEC;")
        IFC.Insert(6, "DATA;")
        IFC.Insert(7, "")
    End Sub

    ''' <summary>
    ''' Returns the DescriptionAttribute text of the enum member, or the member name when the member
    ''' has none.
    ''' </summary>
    Shared Function GetDescription(value As [Enum]) As String
        Dim fieldInfo = value.GetType().GetField(value.ToString())
        Dim attributes = fieldInfo.GetCustomAttributes(GetType(System.ComponentModel.DescriptionAttribute), False)
        Return If(attributes.Length = 0, value.ToString(), TryCast(attributes(0), System.ComponentModel.DescriptionAttribute).Description)
    End Function

#End Region

#Region "Ordena Lista de Acordo com ID"

    ''' <summary>
    ''' Sorts the lines by entity number. The leading '#' of each line is dropped so that the text
    ''' before the first '=' parses as an integer; the list is then ordered numerically and the '#'
    ''' is put back. Numeric order matters because, as text, '#1000' would sort before '#102'. Every
    ''' line must start with '#n=' at this point.
    ''' </summary>
    Private Sub ReordenaLista()
        For t As Integer = 0 To IFC.Count - 1
            IFC(t) = IFC(t).Replace("vbLf & #", "").Remove(0, 1)
        Next
        IFC = IFC.OrderBy(Function(q) Convert.ToInt32(q.Split("="c).First)).ToList
        For w As Integer = 0 To IFC.Count - 1
            IFC(w) = IFC(w).Insert(0, "#")
        Next
    End Sub

    ''' <summary>
    ''' Closes the DATA section and then the exchange structure, after a blank line.
    ''' </summary>
    Private Sub Foot()
        'Insere Rodapé no Código IFC
        IFC.Add("")
        IFC.Add("ENDSEC;")
        IFC.Add("END-ISO-10303-21;")
    End Sub
#End Region

    ''' <summary>
    ''' Quotes text for the file. Empty or Nothing becomes '' because VB's = treats Nothing as
    ''' empty; anything else goes through ConvertHexToChars and is wrapped in single quotes.
    ''' </summary>
    Private Function ReadString(value As String) As String
        If value = "" Then
            Return "''"
        Else
            Return String.Format("'{0}'", ConvertHexToChars(value))
        End If
    End Function

    ''' <summary>
    ''' Reads the shared cancellation flag on VariaveisGerais.geral_ClasseProgresso; the flag is
    ''' polled between occurrences, so a cancel takes effect at the next check.
    ''' </summary>
    Private Function ProcessoCancelado() As Boolean

        If VariaveisGerais.geral_ClasseProgresso.ProcessoCancelado Then Return True
        Return False

    End Function

    ''' <summary>
    ''' Função que valida as escolhas de propriedades default
    ''' </summary>
    ''' <param name="Ocorrencia"></param>
    ''' <param name="Propriedade"></param>
    ''' <returns></returns>
    Private Function GetNameDisplay(Ocorrencia As InfoModelo3d.ClasseOcorrencia, Propriedade As String) As String
        ' Picks Name or DisplayName, quoted by ReadString; a substitute occurrence takes its
        ' parent's value unless ModuleGeral.IncluirOcorrenciaFantasma is set. Any other key leaves
        ' Nothing, which String.Format writes as empty text.
        Dim Name As String = Nothing
        Select Case Propriedade
            Case "Name"
                If Ocorrencia.IsSubstitute And Not ModuleGeral.IncluirOcorrenciaFantasma Then
                    Name = ReadString(Ocorrencia.ParentOccurrence.Name)
                Else
                    Name = ReadString(Ocorrencia.Name)
                End If
            Case "DisplayName"
                If Ocorrencia.IsSubstitute And Not ModuleGeral.IncluirOcorrenciaFantasma Then
                    Name = ReadString(Ocorrencia.ParentOccurrence.DisplayName)
                Else
                    Name = ReadString(Ocorrencia.DisplayName)
                End If
        End Select
        Return Name
    End Function

End Class
