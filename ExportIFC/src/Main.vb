' Exports an Inventor assembly to IFC: everything runs inside the constructor, which reads the
' assembly into a tree of InfoModelo3d.ClasseOcorrencia nodes and passes that tree to Metodos,
' which produces the IFC lines. A first pass counts occurrences and collects substitute documents,
' CriarListaProp gathers the chosen file properties, and NovaEstrutura recurses through the
' occurrences, calling ReadOccurrence for each kept item. ReadOccurrence pulls placement, material
' and triangulated geometry through the helper methods. ClassConfig.ExportDef decides whether
' vertices are written in assembly coordinates with an identity placement, or in part coordinates
' with the occurrence transform as placement. Progress and cancellation go through
' geral_ClasseProgresso, and skipped items are logged in RelatorioLocal.
Imports System.Windows.Threading
Public Class Main
    Public Enum tiposUnidadesEnum
        Texto = 0
        Comprimento = 1
        Area = 2
        Volume = 3
        Massa = 4
        Data = 5
    End Enum


    Shared Property NomeAbaPropriedades As String
    ''' <summary>
    ''' Its Name selects a user coordinate system of the main assembly; only when a name is set is
    ''' GetMatrixUCS used to express placements or vertices relative to it.
    ''' </summary>
    Shared Property TransformMontagem As Transform.TransformAssembly
    ''' <summary>
    ''' Stays an empty list when reading is cancelled or no occurrences exist; otherwise holds the
    ''' lines returned by Metodos.
    ''' </summary>
    Property ArquivoIFC As Generic.List(Of String)
    ''' <summary>
    ''' Set only when Metodos runs, so it stays Nothing after a cancel or when TotalOcc is zero.
    ''' </summary>
    Property Relatorio As ClasseReport
    ''' <summary>
    ''' Collects steps and excluded files while reading; its entries are later appended to
    ''' Relatorio.
    ''' </summary>
    Property RelatorioLocal As ClasseReport

    ''' <summary>
    ''' Sum over all referenced documents of their occurrences at every level, used as the
    ''' denominator of the reading progress.
    ''' </summary>
    Private TotalOcc As Int32
    Private C_InfoExportIFC As ClasseInfoExportIFC
    Private ListaOpenDocs As List(Of InfoModelo3d.ClasseOcorrencia)
    Private ClassePropriedadeModelos As List(Of PropriedadeArquivos.ClassePropriedadeArquivos)
    ''' <summary>
    ''' Full file names of the definition documents behind substitute occurrences, without
    ''' duplicates; ReadFullfileName looks names up here.
    ''' </summary>
    Private ListaDocSubs As List(Of String)
    ''' <summary>
    ''' Counts every occurrence NovaEstrutura visits, including skipped ones, and is never reset, so
    ''' one instance serves one export.
    ''' </summary>
    Private Contador As Integer
    Private Porcentagem As Double
    Private MontagemPrincipal As Inventor.AssemblyDocument

    ''' <summary>
    ''' The order of steps matters: ListaDocSubs and TotalOcc must be filled before CriarListaProp
    ''' and NovaEstrutura use them, and RelatorioLocal must exist before any reader logs an
    ''' exclusion.
    ''' </summary>
    Sub New(InventorApp As Inventor.Application, ActiveAssembly As Inventor.AssemblyDocument, ClasseInfo As ClasseInfoExportIFC, ClasseProp As Generic.List(Of PropriedadeArquivos.ClassePropriedadeArquivos), ElementosIFC As List(Of ClasseElementosIFC), incluirOccInvisivel As Boolean, incluirOccReferencia As Boolean, incluirOccFantasma As Boolean, IncluirWorkSurface As Boolean, IncluirMaterialLayer As Boolean, fatorTolerancia As Double, TipoConversao As String, incluirStorey As Boolean, SurfaceisSolid As Boolean)

        ArquivoIFC = New Generic.List(Of String) 'inicia a lista que vai guardar o IFC

        ThisApplication = InventorApp
        MontagemPrincipal = ActiveAssembly

        Porcentagem = 0
        TotalOcc = 0

        C_InfoExportIFC = ClasseInfo

        ClassePropriedadeModelos = ClasseProp

        ' These options are read later by NovaEstrutura, ReadOccurrence and OccurrenceModel3D, so
        ' they must be set before the tree is built.
        IncluirOcorrenciaInvisivel = incluirOccInvisivel
        IncluirOcorrenciaReferencia = incluirOccReferencia
        IncluirOcorrenciaFantasma = incluirOccFantasma
        IncluirSurface = IncluirWorkSurface
        SurfaceSolid = SurfaceisSolid
        IncluirMaterial = IncluirMaterialLayer
        Fator = fatorTolerancia
        ConversionType = TipoConversao

        ListaDocSubs = New Generic.List(Of String)
        RelatorioLocal = New ClasseReport()
        Funcoes.ReportStep(RelatorioLocal, "Reading properties")

        geral_ClasseProgresso.ReportProgress(0, "Reading properties, please wait...", "-")
        ' For each referenced document, AllReferencedOccurrences returns every occurrence of it at
        ' any depth, so the counts added here cover the whole hierarchy.
        For Each arq As Inventor.Document In ActiveAssembly.AllReferencedDocuments
            Dim Ocorr As Inventor.ComponentOccurrencesEnumerator = ActiveAssembly.ComponentDefinition.Occurrences.AllReferencedOccurrences(arq)
            Dim occSubs = From f As Inventor.ComponentOccurrence In Ocorr.OfType(Of Inventor.ComponentOccurrence)()
                          Where f.IsSubstituteOccurrence.Equals(True)
            For Each occ As Inventor.ComponentOccurrence In occSubs
                ' A document substituted in several places is stored once.
                If Not ListaDocSubs.Contains(occ.Definition.Document.InventorDocument.FullFileName) Then
                    ListaDocSubs.Add(occ.Definition.Document.InventorDocument.FullFileName)
                End If

            Next
            TotalOcc += Ocorr.Count
        Next

        'Recebe o valor de massa total do Assembly
        Dim UnidadeMassa As Double = ActiveAssembly.ComponentDefinition.MassProperties.Mass

        'Cria uma lista dos arquivos que estão incluidos na montagem
        Dim ListaOcorrenciasAssembly As List(Of PropriedadeArquivos.Class_PropOcorrencia) = CriarListaProp(ActiveAssembly.AllReferencedDocuments)

        'Cria hierarquia
        Dim inicio = Now

        ' The root node only carries the assembly name; top-level occurrences become its
        ' SubOcorrencias.
        Dim EstruturaMontagem As New InfoModelo3d.ClasseOcorrencia With {.DisplayName = ActiveAssembly.DisplayName}
        NovaEstrutura(ActiveAssembly.ComponentDefinition.Occurrences, EstruturaMontagem)
        Dim fim = Now
        Dim resultado As TimeSpan = fim - inicio

        ' A cancel leaves ArquivoIFC empty and Relatorio Nothing, which callers can use to tell
        ' that no file was produced.
        If geral_ClasseProgresso.ProcessoCancelado Then
            Exit Sub
        End If

        Funcoes.ReportStep(RelatorioLocal, "Starting to record the IFC file")

        geral_ClasseProgresso.ReportProgress(0, "Writing IFC File", "-")

        'Realiza as funções para escrever o arquivo IFC
        If TotalOcc > 0 Then
            ' Constructing Metodos produces the IFC content and its report, which are read
            ' immediately after.
            Dim met As New Metodos(EstruturaMontagem, ListaOcorrenciasAssembly, C_InfoExportIFC, ElementosIFC, TotalOcc, incluirStorey)
            Funcoes.ReportStep(RelatorioLocal, "Finishing to record the IFC file")
            ArquivoIFC = met.IFC
            ' Exclusions and steps logged while reading are appended to the report from Metodos,
            ' so Relatorio holds both the reading and writing history.
            met.Report.ListaArquivosExcluidos.AddRange(RelatorioLocal.ListaArquivosExcluidos)
            met.Report.ListaSteps.AddRange(RelatorioLocal.ListaSteps)
            Relatorio = met.Report
        End If

    End Sub

    ''' <summary>
    ''' Recursively copies kept occurrences under node i. Phantom or substitute wrappers can be
    ''' skipped while their children are lifted into i, so the tree can be flatter than the
    ''' assembly.
    ''' </summary>
    Private Sub NovaEstrutura(Ocorrencias As Inventor.ComponentOccurrences, i As InfoModelo3d.ClasseOcorrencia)
        For Each Item As Inventor.ComponentOccurrence In Ocorrencias
            'Incrementa a variável Porcentagem de acordo com a quantidade de itens
            Contador += 1
            ' Example: with TotalOcc = 40, the tenth visited item gives 10 / 40 * 100 = 25
            ' percent.
            Porcentagem = (Contador / TotalOcc) * 100
            'Cria a função responsável por alimentar o progresso de leitura
            Dispatcher.CurrentDispatcher.Invoke(DispatcherPriority.Background, New Action(Sub()
                                                                                              geral_ClasseProgresso.ReportProgress(Porcentagem, "Reading Item", Item._DisplayName)
                                                                                          End Sub))
            'Verifica se é pra cancelar o processo
            If geral_ClasseProgresso.ProcessoCancelado Then
                ' Exit Sub only ends this level of recursion; callers stop at their own next
                ' cancel check.
                Exit Sub
            End If
            ' Occurrences without a referenced document descriptor fall through with nothing
            ' recorded.
            If Item.ReferencedDocumentDescriptor Is Nothing Then
            Else
                ' Occurrences whose file cannot be found are skipped without an entry in the
                ' report.
                If Item.ReferencedDocumentDescriptor.ReferenceMissing Then
                    Continue For
                End If

                If Item.Suppressed Then
                    Continue For

                End If

                If Not Item.Suppressed Then

                    ' Reference occurrences are dropped unless IncluirOcorrenciaReferencia is set;
                    ' invisible ones likewise depend on IncluirOcorrenciaInvisivel.
                    If Item.Reference.Equals(True) And Not IncluirOcorrenciaReferencia Then
                        Continue For
                    End If
                    If Item.Visible.Equals(False) And Not IncluirOcorrenciaInvisivel Then
                        Continue For
                    End If

                    Dim OcorrenciaAtiva As InfoModelo3d.ClasseOcorrencia
                    OcorrenciaAtiva = ReadOccurrence(Item)
                    If OcorrenciaAtiva Is Nothing Then
                        ' ReadOccurrence returns Nothing on any exception, so the failure is
                        ' logged here and the item and its children are left out.
                        RelatorioLocal.ListaArquivosExcluidos.Add(New ClasseReport.ArquivosExcluidos() With {.Motivo = "General error on try to read occurrence", .Nome = Item.Name})
                    Else
                        If Item.SubOccurrences.Count > 0 Then
                            Select Case Item.SubOccurrences.Count
                                ' A single child that is a substitute means this occurrence only
                                ' wraps it: with phantoms excluded, the child goes to i and this
                                ' occurrence itself is not added.
                                Case 1
                                    If Not IncluirOcorrenciaFantasma Then
                                        If Item.SubOccurrences(1).IsSubstituteOccurrence Then

                                            NovaEstrutura(Item.SubOccurrences, i)
                                            Continue For
                                        Else
                                            NovaEstrutura(Item.SubOccurrences, OcorrenciaAtiva)
                                        End If
                                    Else
                                        NovaEstrutura(Item.SubOccurrences, OcorrenciaAtiva)
                                    End If
                                Case Else
                                    ' A phantom BOM structure with phantoms excluded passes its
                                    ' children up to i and drops itself; all other cases nest the
                                    ' children under the new node.
                                    If Item.BOMStructure = Inventor.BOMStructureEnum.kPhantomBOMStructure Then
                                        If Not IncluirOcorrenciaFantasma Then
                                            NovaEstrutura(Item.SubOccurrences, i)
                                            Continue For
                                        End If
                                    End If
                                    NovaEstrutura(Item.SubOccurrences, OcorrenciaAtiva)

                            End Select

                        End If

                        ' Added after its children were read, so the node reaches the parent
                        ' already complete.
                        i.SubOcorrencias.Add(OcorrenciaAtiva)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds a node with placement, material, geometry and identity for one occurrence; any
    ''' exception makes the whole call return Nothing.
    ''' </summary>
    Private Function ReadOccurrence(occ As Inventor.ComponentOccurrence) As InfoModelo3d.ClasseOcorrencia
        Try
            'Define a origem de acordo com o tipo de definição de transformação
            Dim Origem As InfoModelo3d.OrigemModelo
            ' In Assembly mode the vertices are already moved into assembly coordinates by
            ' OccurrenceModel3D, so the placement must be the identity to avoid moving them twice.
            If ClassConfig.ExportDef = ClassConfigExport.ExportDefinition.Assembly Then
                Origem = New InfoModelo3d.OrigemModelo() With {
                        .X = 0,
                        .Y = 0,
                        .Z = 0,
                        .VetorX = {1, 0, 0},
                        .VetorY = {0, 1, 0},
                        .VetorZ = {0, 0, 1}
                        }
            Else
                Dim Origin As Inventor.Point = Nothing
                Dim VectorX As Inventor.Vector = Nothing
                Dim VectorY As Inventor.Vector = Nothing
                Dim VectorZ As Inventor.Vector = Nothing
                ' The vertices stay in part coordinates, so a named user coordinate system moves the
                ' placement: the occurrence transform followed by the inverse of the UCS.
                Dim Colocacao As Inventor.Matrix = occ.Transformation
                If Not TransformMontagem.Name = "" Then
                    Colocacao.TransformBy(GetMatrixUCS())
                End If
                ' GetCoordinateSystem fills the four ByRef arguments with the origin and the axis
                ' directions of the placement matrix.
                Colocacao.GetCoordinateSystem(Origin, VectorX, VectorY, VectorZ)
                ' The origin is multiplied by 10 while the axis vectors are not; for example, an
                ' origin X of 2.5 in Inventor's internal centimetres becomes 25.
                Origem = New InfoModelo3d.OrigemModelo() With {
                    .X = Origin.X * 10,
                    .Y = Origin.Y * 10,
                    .Z = Origin.Z * 10,
                    .VetorX = {VectorX.X, VectorX.Y, VectorX.Z},
                    .VetorY = {VectorY.X, VectorY.Y, VectorY.Z},
                    .VetorZ = {VectorZ.X, VectorZ.Y, VectorZ.Z}
                     }
            End If

            'Cria a nova classe ocorrencia
            Dim ClasseOc As InfoModelo3d.ClasseOcorrencia = New InfoModelo3d.ClasseOcorrencia() With {
                .TipoDocumento = occ.DefinitionDocumentType, 'Tipo de documento em Occurrence.DocumentType
                .IsSubstitute = occ.IsSubstituteOccurrence, 'Booleana verifica se a ocorrencia tem substituição de modelo
                .DisplayName = occ._DisplayName,
                .InfoMaterial = GetMaterialModel(occ), 'Coleta informações de material da ocorrencia
                .Geometria = OccurrenceModel3D(occ), 'Função para coletar informações tridimensionais
                .Name = occ.Name,
                .UnicID = occ.Definition.Document.InventorDocument.FullFileName,
                .Origem = Origem
            }

            ' When phantoms are included, nodes are never marked as substitutes, so no substitute
            ' handling is applied downstream.
            If IncluirOcorrenciaFantasma Then
                ClasseOc.IsSubstitute = False
            End If

            If occ.IsSubstituteOccurrence Then
                ' The parent is read recursively, so a chain of substitutes is followed upward; a
                ' failure in that call is caught inside it and leaves ParentOccurrence as Nothing.
                ClasseOc.ParentOccurrence = ReadOccurrence(occ.ParentOccurrence)
            End If

            Return ClasseOc

        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing for anything that is not a part, and Nothing after logging when reading the
    ''' material fails; the occurrence is still kept in either case.
    ''' </summary>
    Private Function GetMaterialModel(Ocorrencia As Inventor.ComponentOccurrence) As InfoModelo3d.MaterialModelo3D
        'Se o arquivo não for .PART, então cancela o processamento da informação
        Try
            If Ocorrencia.DefinitionDocumentType <> Inventor.DocumentTypeEnum.kPartDocumentObject Then
                Return Nothing
            End If
            Dim oPart As Inventor.PartDocument = Ocorrencia.Definition.Document
            Dim CategoriaMaterial As Object = Nothing
            If oPart.ActiveMaterial.Category Is Nothing Then
                ' A material without a category is stored with "$" as its category name.
                CategoriaMaterial = "$"
            Else
                'Coleta a categoria do material, que é o tipo do material que foi aplicado no modelo
                CategoriaMaterial = oPart.ActiveMaterial.CategoryName
            End If
            Dim espessura As String = Nothing
            ' Only when the subtype matches this identifier is the definition read as a
            ' SheetMetalComponentDefinition; all other parts get thickness "0".
            If oPart.DocumentSubType.DocumentSubTypeID = "{9C464203-9BAE-11D3-8BAD-0060B0CE6BB4}" Then
                Dim ChapaMetalica As Inventor.SheetMetalComponentDefinition = oPart.ComponentDefinition
                ' The thickness is multiplied by 10 and converted to text using the current
                ' culture, and the comma is replaced so the decimal separator is a point; for
                ' example, 0.15 gives 1.5, which may first appear as "1,5".
                espessura = Replace(ChapaMetalica.Thickness.Value * 10, ",", ".")
            Else
                espessura = 0d
            End If

            'Coleta as informações de nome do aparência, material e categoria. Atribui estas informações à uma classe existente
            Return New InfoModelo3d.MaterialModelo3D() With {
                .NomeAparencia = oPart.ActiveMaterial.DisplayName,
                .NomeCategoria = CategoriaMaterial,
                .NomeMaterial = oPart.ActiveMaterial.DisplayName,
                .Espessura = espessura
            }
        Catch ex As Exception
            RelatorioLocal.ListaArquivosExcluidos.Add(New ClasseReport.ArquivosExcluidos() With {.Motivo = "Error in material collection", .Nome = Ocorrencia.Name})
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Used for work surfaces when SurfaceSolid is set. In "Document Model" conversion a part takes
    ''' its document's active appearance; otherwise an appearance set on the closest ancestor with
    ''' the given source type wins over the occurrence's own appearance.
    ''' </summary>
    Private Function GetColorModel(Ocorrencia As Inventor.ComponentOccurrence) As InfoModelo3d.CorObjeto
        Try
            If ConversionType = "Document Model" Then
                If Ocorrencia.DefinitionDocumentType = Inventor.DocumentTypeEnum.kPartDocumentObject Then
                    Return ReadColorObject(Ocorrencia.Definition.Document.ActiveAppearance)
                End If
            Else
                Dim ApparenceByOcc As Inventor.Asset = Nothing
                Dim OccOrigem As Inventor.ComponentOccurrence = Ocorrencia.ParentOccurrence
                Do While OccOrigem IsNot Nothing
                    If OccOrigem.AppearanceSourceType = CType(100609, Inventor.AppearanceSourceTypeEnum) Then
                        ApparenceByOcc = OccOrigem.Appearance
                        Exit Do
                    Else
                        OccOrigem = OccOrigem.ParentOccurrence
                    End If
                Loop
                If ApparenceByOcc Is Nothing Then
                    Return ReadColorObject(Ocorrencia.Appearance)
                Else
                    Return ReadColorObject(ApparenceByOcc)
                End If
            End If

        Catch ex As Exception
            ' After logging the error, the method falls through to the occurrence's own
            ' appearance, which is also what an assembly gets in "Document Model" conversion.
            RelatorioLocal.ListaArquivosExcluidos.Add(New ClasseReport.ArquivosExcluidos() With {.Motivo = "Error collecting the color of occurrence", .Nome = Ocorrencia.Name})

        End Try
        Return ReadColorObject(Ocorrencia.Appearance)
    End Function

    ''' <summary>
    ''' Produces one entry for each referenced document, each holding only those chosen properties
    ''' for which readPropertySets returned a value.
    ''' </summary>
    Private Function CriarListaProp(ListaDocumentos As Inventor.DocumentsEnumerator) As List(Of PropriedadeArquivos.Class_PropOcorrencia)
        Dim ListaOcorrencias As New Generic.List(Of PropriedadeArquivos.Class_PropOcorrencia)
        Dim ClasseProp As PropriedadeArquivos.Class_PropOcorrencia
        Dim OutraClasse As PropriedadeArquivos.Class_PropOcorrencia
        For Each Arquivo In ListaDocumentos

            'Cria uma nova classe temporaria para colocar o fullfilename no objeto
            OutraClasse = New PropriedadeArquivos.Class_PropOcorrencia()
            OutraClasse.DisplayName = Arquivo.DisplayName
            ' UnicID goes through ReadFullfileName, the same rule OccurrenceModel3D uses for its
            ' UnicID.
            OutraClasse.UnicID = ReadFullfileName(Arquivo)

            'Cria uma nova classe com as propriedades de usuário que foram escolhidas para serem exportadas
            ClasseProp = OutraClasse
            For Each Prop In ClassePropriedadeModelos
                ' Properties the document does not provide are omitted instead of being stored
                ' with an empty value.
                If Not IsNothing(readPropertySets(Arquivo.PropertySets, Prop.Categoria, Prop.PropriedadeDefaut)) Then

                    ClasseProp.ClasseProp.Add(New PropriedadeArquivos.ClassePropriedadeArquivos() With {
                                              .Categoria = Prop.Categoria,
                                              .PropriedadeAlterada = Prop.PropriedadeAlterada,
                                              .PropriedadeDefaut = Prop.PropriedadeDefaut,
                                              .TipoPropriedade = Prop.TipoPropriedade,
                                              .Valor = readPropertySets(Arquivo.PropertySets, Prop.Categoria, Prop.PropriedadeDefaut)
                                              })
                End If

            Next
            ListaOcorrencias.Add(ClasseProp)
        Next

        Return ListaOcorrencias
    End Function

    ''' <summary>
    ''' Triangulates the occurrence into Solids3d entries: optional work surfaces first, then the
    ''' bodies chosen by DefineLeituraSurfaces. Returns Nothing when the user cancels.
    ''' </summary>
    Private Function OccurrenceModel3D(Occurrence As Inventor.ComponentOccurrence) As InfoModelo3d.ClasseModelo3D
        Dim tolerancia As Double = Fator
        'Lista de objetos do classe  Solids3d para coletar as geometrias
        Dim ListaSolidos3d As New List(Of InfoModelo3d.Solids3d)

        ' These arrays are passed ByRef to CalculateFacetsAndTextureMap and refilled on every
        ' call, so each body reads only its own results.
        Dim lCount, lCountVertices As Long
        Dim VetorVertices, VetorNormals, VetorFaceNormals As Double()
        Dim VetorIndices As Integer()
        VetorVertices = New Double(-1) {}
        VetorNormals = New Double(-1) {}
        VetorIndices = New Integer(-1) {}
        VetorFaceNormals = New Double(-1) {}

        Dim ii As Integer = 0

        Dim TransientGeometry As Inventor.TransientGeometry = g_inventorApplication.TransientGeometry

        'Verifica se deve incluir superficies de trabalho
        If IncluirSurface Then
            ' Assembly occurrences are not searched for work surfaces; their parts contribute
            ' theirs when they are visited.
            If Not Occurrence.DefinitionDocumentType = Inventor.DocumentTypeEnum.kAssemblyDocumentObject Then
                For Each oWrkSurf As Inventor.WorkSurface In Occurrence.Definition.WorkSurfaces
                    If geral_ClasseProgresso.ProcessoCancelado Then
                        Return Nothing
                    End If


                    For Each oSb As Inventor.SurfaceBody In oWrkSurf.SurfaceBodies

                        ' The visibility of the body is taken from the first body in the same work
                        ' surface with the same name, and defaults to visible when none matches.
                        Dim ArrayofSurfaceBodies = From t As Inventor.SurfaceBody In oWrkSurf.SurfaceBodies.OfType(Of Inventor.SurfaceBody)()
                                                   Where t.Name.Equals(oSb.Name)

                        Dim SurfaceIsVisible As Boolean = True
                        If ArrayofSurfaceBodies.Count > 0 Then
                            SurfaceIsVisible = ArrayofSurfaceBodies(0).Visible
                        End If

                        If SurfaceIsVisible Then
                            Dim VectSolidVertices As New List(Of Double)
                            Dim VectSolidIndices As New List(Of Integer)
                            'Calcula os facets de uma superficie
                            oSb.CalculateFacetsAndTextureMap(tolerancia, lCount, lCountVertices, VetorVertices, VetorNormals, VetorIndices, VetorFaceNormals)

                            If lCountVertices > 0 Then
                                ' Example: nine values give i = 0, 3 and 6, so three points are
                                ' built.
                                For i = 0 To VetorVertices.Count - 1 Step 3
                                    Dim oPoint As Inventor.Point = TransientGeometry.CreatePoint(VetorVertices(i), VetorVertices(i + 1), VetorVertices(i + 2))

                                    If ClassConfig.ExportDef = ClassConfigExport.ExportDefinition.Assembly Then
                                        ' Work surfaces come from the definition in part
                                        ' coordinates, so in Assembly mode each point is moved by
                                        ' the occurrence transform first.
                                        oPoint.TransformBy(Occurrence.Transformation)
                                    End If
                                    ' Applied after the occurrence transform, so points end up
                                    ' relative to the named user coordinate system. In Model mode
                                    ' ReadOccurrence applies it to the placement instead.
                                    If Not TransformMontagem.Name = "" And ClassConfig.ExportDef = ClassConfigExport.ExportDefinition.Assembly Then
                                        oPoint.TransformBy(GetMatrixUCS())
                                    End If
                                    ' A precision of 5 keeps the raw values; any other value
                                    ' rounds, so with precision 3 the value 1.23456 becomes 1.235.
                                    If ClassConfig.Precision = 5 Then
                                        VectSolidVertices.Add(oPoint.X)
                                        VectSolidVertices.Add(oPoint.Y)
                                        VectSolidVertices.Add(oPoint.Z)
                                    Else
                                        VectSolidVertices.Add(Math.Round(oPoint.X, ClassConfig.Precision))
                                        VectSolidVertices.Add(Math.Round(oPoint.Y, ClassConfig.Precision))
                                        VectSolidVertices.Add(Math.Round(oPoint.Z, ClassConfig.Precision))
                                    End If


                                Next

                                'Lista de indices de faces
                                'Monta a lista de coordenadas
                                For Each Indice In VetorIndices
                                    ' Indices are copied unchanged, so they keep pointing at the
                                    ' vertex triplets in the same order.
                                    VectSolidIndices.Add(Indice)
                                Next
                            End If

                            If SurfaceSolid = False Then
                                ' Without SurfaceSolid, work surfaces get a fixed orange colour at
                                ' half opacity instead of the model colour.
                                ListaSolidos3d.Add(New InfoModelo3d.Solids3d With {
                                    .DisplayName = oSb.Name,
                                    .Coordenadas = VectSolidVertices.ToList(),
                                    .Indices = VectSolidIndices.ToList(),
                                    .CorModelo = New InfoModelo3d.CorObjeto() With {.R = convertRGB(255), .G = convertRGB(165), .B = convertRGB(0), .NomeCor = "Surface Color", .Opacidade = "0.5"}
                                                  })
                            Else
                                ListaSolidos3d.Add(New InfoModelo3d.Solids3d With {
                                    .DisplayName = oSb.Name,
                                    .Coordenadas = VectSolidVertices.ToList(),
                                    .Indices = VectSolidIndices.ToList(),
                                    .CorModelo = GetColorModel(Occurrence)
                                                  })
                            End If

                        End If
                    Next

                Next
            End If
        End If
        'Ao calcular as faces e as normais, ele extrai as coordenadas dos pontos das faces da peça
        'Get the vertexes
        'Get the normals (3 triplets per vertex) together with the texture map "s,t" coordinates (2 per vertex)

        For Each oSb As Inventor.SurfaceBody In DefineLeituraSurfaces(Occurrence)
            If geral_ClasseProgresso.ProcessoCancelado Then
                Return Nothing
            End If

            ' Only visible bodies are triangulated and exported.
            Dim SurfaceIsVisible As Boolean = oSb.Visible
            If SurfaceIsVisible Then
                Dim VectSolidVertices As New List(Of Double)
                Dim VectSolidIndices As New List(Of Integer)
                'Calcula os facets de cada superficie exportada, de acordo com a ocorrencia pai
                oSb.CalculateFacetsAndTextureMap(tolerancia, lCount, lCountVertices, VetorVertices, VetorNormals, VetorIndices, VetorFaceNormals)

                If lCountVertices > 0 Then
                    For i = 0 To VetorVertices.Count - 1 Step 3
                        Dim oPoint As Inventor.Point = TransientGeometry.CreatePoint(VetorVertices(i), VetorVertices(i + 1), VetorVertices(i + 2))

                        ' The transform is applied to a copy, leaving the point that was built
                        ' from the facet values unchanged.
                        Dim oPointCopy As Inventor.Point = oPoint.Copy
                        ' Only assembly coordinates are moved here; in Model mode the UCS goes into
                        ' the placement (ReadOccurrence).
                        If Not TransformMontagem.Name = "" And ClassConfig.ExportDef = ClassConfigExport.ExportDefinition.Assembly Then
                            oPointCopy.TransformBy(GetMatrixUCS())
                        End If

                        If ClassConfig.Precision = 5 Then
                            VectSolidVertices.Add(oPointCopy.X)
                            VectSolidVertices.Add(oPointCopy.Y)
                            VectSolidVertices.Add(oPointCopy.Z)
                        Else
                            VectSolidVertices.Add(Math.Round(oPointCopy.X, ClassConfig.Precision))
                            VectSolidVertices.Add(Math.Round(oPointCopy.Y, ClassConfig.Precision))
                            VectSolidVertices.Add(Math.Round(oPointCopy.Z, ClassConfig.Precision))
                        End If


                    Next

                    'Lista de indices de faces
                    'Monta a lista de coordenadas
                    For Each Indice In VetorIndices
                        VectSolidIndices.Add(Indice)
                    Next
                End If

                Dim VectColorRelated As InfoModelo3d.CorObjeto = Nothing
                ' In Model mode the colour comes from the definition document's active appearance;
                ' in Assembly mode GetColor lets an appearance set on an ancestor occurrence take
                ' priority.
                If ClassConfig.ExportDef = ClassConfigExport.ExportDefinition.Model Then
                    Dim oPart As Inventor.PartDocument = Occurrence.Definition.Document
                    VectColorRelated = ReadColorObject(oPart.ActiveAppearance)
                Else
                    VectColorRelated = GetColor(Occurrence)

                End If

                ListaSolidos3d.Add(New InfoModelo3d.Solids3d With {
                                    .DisplayName = oSb.Name,
                                    .Coordenadas = VectSolidVertices.ToList(),
                                    .Indices = VectSolidIndices.ToList(),
                                    .CorModelo = VectColorRelated
                                                  })
            End If

        Next

        ' UnicID and FullFileName use the same value, so geometry and property entries for the
        ' same file share one key.
        Dim OccClass As New InfoModelo3d.ClasseModelo3D With {
            .ActiveOccurencce = Occurrence,
            .UnicID = ReadFullfileName(Occurrence.Definition.Document),
            .FullFileName = ReadFullfileName(Occurrence.Definition.Document),
            .ListSolids = ListaSolidos3d
        }
        Return OccClass

    End Function

    ''' <summary>
    ''' Walks up the parent chain and uses the appearance of the first ancestor whose source type
    ''' matches the given enum value; if none matches, it uses the occurrence's own appearance.
    ''' </summary>
    Private Function GetColor(Occurrence As Inventor.ComponentOccurrence) As InfoModelo3d.CorObjeto
        Dim ApparenceByOcc As Inventor.Asset = Nothing
        Dim OccOrigem As Inventor.ComponentOccurrence = Occurrence.ParentOccurrence
        Do While OccOrigem IsNot Nothing
            If OccOrigem.AppearanceSourceType = CType(100609, Inventor.AppearanceSourceTypeEnum) Then
                ApparenceByOcc = OccOrigem.Appearance
                Exit Do
            Else
                OccOrigem = OccOrigem.ParentOccurrence
            End If
        Loop
        If ApparenceByOcc Is Nothing Then
            Return ReadColorObject(Occurrence.Appearance)
        Else
            Return ReadColorObject(ApparenceByOcc)
        End If
    End Function

    ''' <summary>
    ''' Assembly mode reads the occurrence's bodies in assembly space, which is why the main loop
    ''' adds no occurrence transform; Model mode reads the definition's bodies in part space, with
    ''' the placement taken from ReadOccurrence.
    ''' </summary>
    Private Function DefineLeituraSurfaces(OcorrenciaAtiva As Inventor.ComponentOccurrence) As Inventor.SurfaceBodies
        If ClassConfig.ExportDef = ClassConfigExport.ExportDefinition.Assembly Then
            Return OcorrenciaAtiva.SurfaceBodies
        Else
            Return OcorrenciaAtiva.Definition.SurfaceBodies

        End If
    End Function

    Private Function GetSurfaceBody(occ As Inventor.ComponentOccurrence, isSolid As Boolean) As List(Of Inventor.SurfaceBody)
        Dim ListaSurface As New List(Of Inventor.SurfaceBody)
        If IncluirOcorrenciaInvisivel And Not occ.Visible Then
            Return ListaSurface
        Else
            If isSolid Then
                For Each Solido As Inventor.SurfaceBody In occ.Definition.SurfaceBodies
                    ListaSurface.Add(Solido)
                Next
            Else
                For Each oWrkSurf As Inventor.WorkSurface In occ.Definition.WorkSurfaces
                    For Each oSb As Inventor.SurfaceBody In oWrkSurf.SurfaceBodies
                        If IncluirOcorrenciaInvisivel And occ.Visible Then
                            ListaSurface.Add(oSb)
                        End If
                    Next
                Next
            End If
            Return ListaSurface
        End If

    End Function

    ''' <summary>
    ''' The UCS is looked up by name in the main assembly and its transformation is inverted, so
    ''' applying the result expresses an assembly point in UCS coordinates; the lookup and inversion
    ''' are repeated on every call, including once per vertex.
    ''' </summary>
    Private Function GetMatrixUCS() As Inventor.Matrix
        Dim Mat As Inventor.UserCoordinateSystem = MontagemPrincipal.ComponentDefinition().UserCoordinateSystems.Item(TransformMontagem.Name)
        Dim Matr As Inventor.Matrix = Mat.Transformation
        Matr.Invert()
        Return Matr
    End Function

    ''' <summary>
    ''' Returns the matching entry from ListaDocSubs when the document was a substitute, otherwise
    ''' the document's own FullFileName.
    ''' </summary>
    Private Function ReadFullfileName(oPart As Inventor.Document) As String

        Dim TesteSub As String = ListaDocSubs.Find(Function(x As String) x.Equals(oPart.FullFileName))
        If Not TesteSub Is Nothing Then
            Return TesteSub
        Else
            Return oPart.FullFileName
        End If
    End Function

End Class
