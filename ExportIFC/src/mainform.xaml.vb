' Provides the main export window: it gathers IFC header text, the properties to write,
' element-type mappings and coordinate settings from the form, then runs the conversion and writes
' the IFC file. The constructor fills the format list, the property tree and the UCS list from the
' active assembly. BtnOk_Click copies the form state into fields and shared settings on Main and
' ModuleGeral, then calls ExecutaTrabalho. ExecutaTrabalho collects the rest from the controls,
' builds a Main object that does the conversion, shows its report, and writes the file unless
' cancelled. btnImport_Click and btnExport_Click load and save the same settings through
' ModuloSave.
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Class MainForm
    Dim ProgressoCancelado As Boolean
    Dim NomeArquivoIFC As String
    Dim Win As Window
    ''' <summary>
    ''' The assembly the form was opened for; it supplies the UCS list, the occurrence list, the
    ''' property sets and the default file names.
    ''' </summary>
    Dim MontagemAtiva As Inventor.AssemblyDocument
    ''' <summary>
    ''' Start time of the current export; EditTxtProcess subtracts it from Now to show the elapsed
    ''' time.
    ''' </summary>
    Dim TempoProcesso As Date
    'Settings hide component
    Dim NomeUCS As String
    ''' <summary>
    ''' These option fields are copied from their check boxes in BtnOk_Click on every run and passed
    ''' unchanged to the Main constructor.
    ''' </summary>
    Dim ExibirCompOculto As Boolean
    Dim ExibirCompFantas As Boolean
    Dim ExibirCompRefere As Boolean
    Dim ExibirSurface As Boolean
    Dim SurfaceSolid As Boolean
    Dim IncluirStorey As Boolean
    Dim ExibirMaterialLayer As Boolean
    ''' <summary>
    ''' Conversion tolerance chosen from cmbResolution. It keeps its last value when no resolution
    ''' entry is selected.
    ''' </summary>
    Dim FatorTol As Double
    ''' <summary>
    ''' Text of cmbColorsModel at the time of the run, passed to Main as the export type.
    ''' </summary>
    Dim TipoExportacao As String

    ''' <summary>
    ''' InitializeComponent must run first, because every later line reads named controls that exist
    ''' only after the markup is loaded.
    ''' </summary>
    Public Sub New(ActiveAssembly As Inventor.AssemblyDocument, Window As Window, TemAtualizacao As Boolean)
        InitializeComponent()
        MontagemAtiva = ActiveAssembly
        Win = Window
        ' Shows the version notice only when the caller reports an update; clicking it opens a web
        ' page (see BordaInfoVersion_MouseDown).
        If TemAtualizacao Then
            BordaInfoVersion.Visibility = Visibility.Visible
        End If
        ProgressoCancelado = False
        'Define IFC Version
        Dim Cmbx As ComboBox = DirectCast(StackPropertiesIFC.Children(0), Linha).CmbValor
        ' Item order matters: ColectInfoIFC casts SelectedIndex straight to IFCFormtTypeEnum, so
        ' index 0 is IFC 4 and index 1 is IFC 2x3.
        Cmbx.Items.Add("IFC 4")
        Cmbx.Items.Add("IFC 2x3")
        'set panel to inform custom properies
        VariaveisGerais.geral_PainelCustom = DirectCast(StackPropCustom.Children(0), PainelCustom)
        ' Shared progress object used by ExecutaTrabalho to report, and by BtnCancel_Click to flag
        ' cancellation.
        VariaveisGerais.geral_ClasseProgresso = New ClasseProgresso(DirectCast(StackProgresso.Children(0), UserControlProgressBar))
        'List visible properties
        ListProperties(MontagemAtiva)
        'Create UCS list
        For Each UCS As Inventor.UserCoordinateSystem In MontagemAtiva.ComponentDefinition.UserCoordinateSystems
            ' Because this is inside the loop, the third filter entry (the UCS option, index 2) is
            ' enabled only when the assembly has at least one user coordinate system.
            If cmbFiltro.Items.Contains("UCS").Equals(False) Then
                cmbFiltro.Items(2).IsEnabled = True
            End If
            ' UCS names are added in collection order, so combo index n maps to
            ' UserCoordinateSystems item n + 1 in cmbUCS_SelectionChanged.
            cmbUCS.Items.Add(UCS.Name)
        Next
        ' Handlers are attached after the lists are filled, so the fills above raise no selection
        ' events.
        CriarEventos()
    End Sub

    ''' <summary>
    ''' Attaches the three selection handlers that btnImport_Click detaches while it writes imported
    ''' values into these combos.
    ''' </summary>
    Private Sub CriarEventos()
        AddHandler cmbFiltro.SelectionChanged, AddressOf cmbFiltro_SelectionChanged
        AddHandler cmbUCS.SelectionChanged, AddressOf cmbUCS_SelectionChanged
        AddHandler cmbResolution.SelectionChanged, AddressOf cmbResolution_SelectionChanged
    End Sub

    ''' <summary>
    ''' Must detach the same method references CriarEventos attached, so a remove followed by an add
    ''' leaves exactly one handler on each combo.
    ''' </summary>
    Private Sub RemoverEventos()
        RemoveHandler cmbFiltro.SelectionChanged, AddressOf cmbFiltro_SelectionChanged
        RemoveHandler cmbUCS.SelectionChanged, AddressOf cmbUCS_SelectionChanged
        RemoveHandler cmbResolution.SelectionChanged, AddressOf cmbResolution_SelectionChanged
    End Sub

    ''' <summary>
    ''' Builds one mapping row per occurrence of every document the assembly references, each with a
    ''' combo of IFC entity names, and enables the bulk-apply controls.
    ''' </summary>
    Private Sub ListarOcorrencias()
        ' Splitting on the first character of vbCrLf cuts at CR; the LF left at the start of each
        ' following entry is removed when the list is built below.
        Dim ListEntidadesIFC() As String = My.Resources.EntidadesIFC.Split(CType(vbCrLf, Char))

        Dim lstEntidades As New List(Of String)
        Dim lst_OcorrenciaArquivoReferenciados As New List(Of Inventor.ComponentOccurrence)
        Dim Cont As Integer = 0
        ' A document placed several times yields several occurrences, so it gets several rows;
        ' Cont is the total row count.
        For Each DocRef In MontagemAtiva.AllReferencedDocuments
            Dim lstOcorrencias = MontagemAtiva.ComponentDefinition.Occurrences.AllReferencedOccurrences(DocRef)
            For Each ocurrence In lstOcorrencias
                lst_OcorrenciaArquivoReferenciados.Add(ocurrence)
            Next
            Cont += lstOcorrencias.Count
        Next

        'Atualiza lista na combobox       
        Dispatcher.Invoke(New Action(Sub()

                                         ' Example: resource text "IfcBeam" CR LF "IfcColumn"
                                         ' splits to "IfcBeam" and LF + "IfcColumn", and the
                                         ' Replace turns the second into "IfcColumn".
                                         For Count As Integer = 0 To ListEntidadesIFC.Length - 1
                                             lstEntidades.Add(ListEntidadesIFC(Count).Replace(CType(vbLf, Char), ""))
                                         Next
                                         ' The same list instance feeds this combo and every row's
                                         ' LstCombo, so all rows offer identical entity names.
                                         cmbElement.ItemsSource = lstEntidades
                                     End Sub))

        'Atualiza lista de ocorrencia
        Dispatcher.Invoke(New Action(Sub()
                                         For Each Ocorrencia In lst_OcorrenciaArquivoReferenciados
                                             ' Rows are appended; StackElementos is not cleared
                                             ' first. Each row's Nome later becomes the key
                                             ' ExecutaTrabalho sends to Main.
                                             StackElementos.Children.Add(New Linha With {.Nome = Ocorrencia.Name, .TipoLinha = Linha.TipoLinhaEnum.Combo, .LstCombo = lstEntidades})
                                         Next
                                         ' Shows the occurrence count; it equals the number of
                                         ' rows added by this call.
                                         txtQtElements.Text = CType(Cont, String)
                                         StackQtElements.Visibility = Visibility.Visible
                                         StackElementsIFC.IsEnabled = True
                                     End Sub))
        ' Enables bulk assignment only once rows exist for btnApplyElement_Click to act on.
        btnApplyElement.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Order matters here: the shared Main settings and the option fields must be set before
    ''' ExecutaTrabalho builds the Main object that reads them.
    ''' </summary>
    Private Sub BtnOk_Click(sender As Object, e As RoutedEventArgs)
        'Settings Transform/------------------------------------------------------------------------------------------------
        NomeUCS = String.Empty
        ' A fresh transform object each run, so a translation or origin from an earlier run does
        ' not carry over when its box is now unchecked.
        Main.TransformMontagem = New Transform.TransformAssembly
        If CheckCorrecao.IsChecked Then
            ' Multiplying the text by 1 forces a numeric conversion under the current culture, and
            ' CType turns it back into text. Since '.' is first rewritten as the culture's decimal
            ' separator, "12.5" reads as 12.5 in any culture. Non-numeric text throws
            ' InvalidCastException, which nothing here catches.
            Dim VirgPt As String = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator
            Main.TransformMontagem.Trans = New Transform.Translation With {.X = CType(txt_TranslacaoX.Text.Replace(".", VirgPt) * 1, String), .Y = CType(txt_TranslacaoY.Text.Replace(".", VirgPt) * 1, String), .Z = CType(txt_TranslacaoZ.Text.Replace(".", VirgPt) * 1, String), .EixoRotacao = cmbEixoRotacao.Text, .AngRotacao = txt_AngRotacao.Text}
        End If
        ' An origin is set only for the UCS filter: the origin is fixed at 0,0,0 and the UCS name
        ' goes both to the transform and, through NomeUCS, to the header info.
        If CheckDefinePonto.IsChecked Then
            If cmbFiltro.Text = "UCS" Then
                Main.TransformMontagem.Origin = New Transform.Origin With {.X = 0, .Y = 0, .Z = 0}
                NomeUCS = cmbUCS.Text
                Main.TransformMontagem.Name = NomeUCS
            End If
        End If
        'Settings Name tab-----------------------------------------------------------------------------------------------------------------------
        Dim NomeAba As String = DirectCast(GridProp.Children(0), Linha).ValorLinha
        ' An empty tab name falls back to a fixed default, so Main always gets a non-empty
        ' property tab name.
        If NomeAba = "" Then
            Main.NomeAbaPropriedades = "galriVo"
        Else
            Main.NomeAbaPropriedades = NomeAba
        End If
        'Settings Il Visible component----------------------------------------------------------------------------------------------------------
        ExibirCompFantas = CheckPhanton.IsChecked
        ' IsChecked is a nullable Boolean; assigning it to a Boolean field converts it implicitly.
        ExibirCompOculto = CheckHidden.IsChecked
        ExibirCompRefere = CheckReference.IsChecked
        ExibirSurface = CheckWorkSurface.IsChecked
        SurfaceSolid = CheckSurfaceSolid.IsChecked
        ExibirMaterialLayer = CheckMaterialLayer.IsChecked
        IncluirStorey = CheckIncludeBuildingStorey.IsChecked
        ' Resolution entries map by index: 0 to 0.005, 1 to 0.05, 2 to 0.5, 3 to 1, 4 to 5, and 5
        ' reads a custom value from txtToleranceConversion.
        Select Case cmbResolution.SelectedIndex
            Case 0
                FatorTol = 0.005
            Case 1
                FatorTol = 0.05
            Case 2
                FatorTol = 0.5
            Case 3
                FatorTol = 1
            Case 4
                FatorTol = 5
            Case 5
                Dim VirgPt As String
                VirgPt = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator
                ' Rewriting '.' as the culture's separator lets "0.2" parse as 0.2 where the
                ' separator is a comma; text that still is not a number makes Double.Parse throw.
                Dim TxtfatorK As String = txtToleranceConversion.Text.Replace(".", VirgPt)
                FatorTol = Double.Parse(TxtfatorK, System.Globalization.CultureInfo.CurrentCulture)
        End Select

        TipoExportacao = cmbColorsModel.Text
        'Load Class Config
        ModuleGeral.ClassConfig = New ClassConfigExport
        ' Precision is one more than the selected index: the first entry gives 1, and no selection
        ' (-1) gives 0.
        ModuleGeral.ClassConfig.Precision = cmbPrecision.SelectedIndex + 1
        ' The export assembly box picks Assembly definition when checked and Model otherwise.
        ModuleGeral.ClassConfig.ExportDef = DefineExportDefinition(CheckExportAssembly.IsChecked)

        'File save
        Dim SaveIFC As New System.Windows.Forms.SaveFileDialog
        ' The dialog lists only the IFC filter, and AddExtension appends ".ifc" when the user
        ' types a name without it.
        SaveIFC.Filter = "IFC Files (*.ifc)|*.ifc"
        SaveIFC.FilterIndex = 2
        SaveIFC.RestoreDirectory = True
        SaveIFC.AddExtension = True

        ' Example: display name "Frame.iam" proposes "Frame.ifc". The Replace changes every "iam"
        ' in the name, not only the extension.
        SaveIFC.FileName = MontagemAtiva.DisplayName.Replace("iam", "ifc")

        ' Nothing runs if the user cancels the dialog; the settings prepared above stay only in
        ' the fields and shared objects.
        If SaveIFC.ShowDialog() = Forms.DialogResult.OK Then
            NomeArquivoIFC = SaveIFC.FileName
            ' Locks the form and clears the previous report while the export runs;
            ' EditControlesFim undoes the locking when ExecutaTrabalho ends.
            BtnOk.IsEnabled = False
            borderProcessFinsh.Visibility = Visibility.Collapsed
            BtnCancel.IsEnabled = True
            GridMain.IsEnabled = False
            StackListaArquivos.Children.Clear()
            btnExportRelat.IsEnabled = False
            tabIFCInformation.Background = New SolidColorBrush(Colors.Transparent)
            ' ExecutaTrabalho runs on this thread, so the next lines only run after the export and
            ' file writing have finished.
            ExecutaTrabalho()
            ' Opens the IFC path with the program associated with .ifc files.
            If CheckOpenFile.IsChecked Then
                Process.Start(NomeArquivoIFC)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only raises the cancel flag; ExecutaTrabalho reads ClasseProgresso.ProcessoCancelado after
    ''' Main returns to decide whether to write the file.
    ''' </summary>
    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs)
        VariaveisGerais.geral_ClasseProgresso.CancelarAtividade()
    End Sub

    ''' <summary>
    ''' Restores the controls BtnOk_Click disabled, and enables the report export now that a report
    ''' exists.
    ''' </summary>
    Private Sub EditControlesFim()
        GridMain.IsEnabled = True
        BtnOk.IsEnabled = True
        BtnCancel.IsEnabled = False
        btnExportRelat.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Runs one export: collects input from the form, runs the conversion in the Main constructor,
    ''' shows its report, writes the file unless cancelled, and shows the result.
    ''' </summary>
    Private Sub ExecutaTrabalho()
        TempoProcesso = Now
        ' The flag is reset before each run so a cancellation from an earlier export does not stop
        ' this one.
        VariaveisGerais.geral_ClasseProgresso.ProcessoCancelado = False
        StackProgresso.Visibility = Visibility.Visible
        ' Both collectors read controls through Dispatcher.Invoke; called from the UI thread the
        ' delegate runs at once, so results are ready on return.
        Dim InfoExportIFC = ColectInfoIFC()
        Dim PropArquivos = ColectPropIFC()
        Dim ListElementsIFC As New List(Of ClasseElementosIFC)
        'Coleta o tipo se componente a ser convertido para o IFC pelos objetos selecionados----------------------------------------------------
        Dispatcher.Invoke(New Action(Sub()
                                         ' Each row becomes a name-to-entity pair; a row with no
                                         ' entity chosen sends an empty IFCElement.
                                         For Each lin As Linha In StackElementos.Children
                                             ListElementsIFC.Add(New ClasseElementosIFC With {.Name = lin.Nome, .IFCElement = lin.CmbValor.Text})
                                         Next

                                     End Sub))


        ' Sends the first progress message before the Main constructor starts the conversion.
        VariaveisGerais.geral_ClasseProgresso.ReportProgress(0, "Starting process, please wait...", "-")
        ' The conversion happens inside this constructor; it uses the active edit document, which
        ' may differ from MontagemAtiva if another document is being edited.
        Dim EstruturaPrincipal = New Main(Globals.g_inventorApplication, DirectCast(Globals.g_inventorApplication.ActiveEditDocument, Inventor.AssemblyDocument), InfoExportIFC, PropArquivos, ListElementsIFC, ExibirCompOculto, ExibirCompRefere, ExibirCompFantas, ExibirSurface, ExibirMaterialLayer, FatorTol, TipoExportacao, IncluirStorey, SurfaceSolid)

        'Update lista de erros
        If EstruturaPrincipal.Relatorio IsNot Nothing Then
            ' Rebuilds both report lists from scratch so only this run's steps and excluded files
            ' are shown.
            Dispatcher.Invoke(New Action(Sub()
                                             StackListaArquivos.Children.Clear()
                                             StackListaSteps.Children.Clear()
                                             StackSteps.Visibility = Visibility.Visible

                                             ' Steps are sorted by their time before display, so
                                             ' they appear in time order.
                                             EstruturaPrincipal.Relatorio.ListaSteps = EstruturaPrincipal.Relatorio.ListaSteps.OrderBy(Function(c) c.Time).ToList
                                             For Each ItemSteps In EstruturaPrincipal.Relatorio.ListaSteps
                                                 StackListaSteps.Children.Add(New TextBlock With {.Text = String.Format("{0} | {1}", ItemSteps.Time, ItemSteps.Description)})
                                             Next

                                             ' Any excluded file turns the information tab orange
                                             ' and adds one PainelReport per entry; EditTxtProcess
                                             ' counts these panels to report completion with
                                             ' errors.
                                             If EstruturaPrincipal.Relatorio.ListaArquivosExcluidos.Count > 0 Then
                                                 tabIFCInformation.Background = New SolidColorBrush(Colors.Orange)
                                                 StackRelatorio.Visibility = Visibility.Visible
                                                 StackListaArquivos.Visibility = Visibility.Visible
                                                 For Each ItemLista In EstruturaPrincipal.Relatorio.ListaArquivosExcluidos
                                                     StackListaArquivos.Children.Add(New PainelReport With {.ifcelemento = ItemLista.Nome, .erroMotivo = ItemLista.Motivo})
                                                 Next
                                             End If

                                         End Sub))
        End If

        ' A cancelled run writes nothing, so any file already at that path is left as it was.
        If Not VariaveisGerais.geral_ClasseProgresso.ProcessoCancelado Then EscreveArquivo(EstruturaPrincipal)
        EditTxtProcess(VariaveisGerais.geral_ClasseProgresso.ProcessoCancelado)
        EditControlesFim()
        ' Hides the progress bar after the final status text is set.
        StackProgresso.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Writes every line of API.ArquivoIFC in order, each followed by CRLF, to the path chosen in
    ''' BtnOk_Click.
    ''' </summary>
    Private Sub EscreveArquivo(API As Main)
        ' Deletes any existing file first, so the result holds only this run's lines.
        If My.Computer.FileSystem.FileExists(NomeArquivoIFC) Then
            My.Computer.FileSystem.DeleteFile(NomeArquivoIFC)
        End If
        ' Text is written as ISO-8859-1, so characters outside that set cannot be stored as they
        ' are.
        Dim sw As New System.IO.StreamWriter(NomeArquivoIFC, False, Encoding.GetEncoding("ISO-8859-1"))
        ' ArquivoIFC is read by index from 0 to Count - 1; an empty list produces an empty file.
        For CountArq = 0 To API.ArquivoIFC.Count - 1
            sw.Write(API.ArquivoIFC(CountArq) + vbCrLf)
        Next
        ' Close flushes the buffered text; if a write throws before this, the writer is not closed
        ' here.
        sw.Close()
    End Sub

    ''' <summary>
    ''' Builds the standard-property tree: one node per property set of the document, with a check
    ''' box for each property listed in the MapProperties resource.
    ''' </summary>
    Private Sub ListProperties(Documento As Inventor.Document)

        'Lista de Propriedades para listar no datagrid
        ' Split on CR with the LF of each CRLF taken out, as ListarOcorrencias does for EntidadesIFC.
        Dim ListPropriedade() As String = My.Resources.MapProperties.Replace(vbLf, "").Split(CType(vbCrLf, Char))
        ' Maps a property name to its unit-type name. Dictionary.Add throws if the resource lists
        ' the same name twice.
        Dim DicPropriedades As New Dictionary(Of String, String)
        For Count = 0 To ListPropriedade.Count - 1
            ' Each resource line is "Name|Type". The key is the text before the first '|' and the
            ' value the text after the last, so "Mass|Mass" gives key Mass and value Mass.
            DicPropriedades.Add(ListPropriedade(Count).Split(CType("|", Char)).First, ListPropriedade(Count).Split(CType("|", Char)).Last)
        Next

        'Varre as propriedades para montar treeview de acordo com as propriedades padrão
        For CountSec As Integer = 1 To Documento.PropertySets.Count - 1
            ' Inventor collections are 1-based; this loop visits set indices 1 to Count - 1 and
            ' makes one tree node for each.
            Dim ItemTree As New TreeViewItem
            ItemTree.Header = Documento.PropertySets.Item(CountSec).Name
            For CountProp As Integer = 1 To Documento.PropertySets.Item(CountSec).Count
                ' Properties named "Categories" are never offered, even if the resource lists that
                ' name.
                If Not Documento.PropertySets.Item(CountSec).Item(CountProp).Name = "Categories" Then
                    ' Only properties named in the resource get a check box; others are not shown.
                    If DicPropriedades.ContainsKey(Documento.PropertySets.Item(CountSec).Item(CountProp).Name) Then
                        Dim itemcheck As New CheckBox
                        ' The mapped type name is parsed case-insensitively into
                        ' tiposUnidadesEnum; a name that matches no member makes Enum.Parse throw
                        ' and stops the whole listing.
                        itemcheck.Content = New PropriedadePadrao With {.checkControle = itemcheck, .Categoria = Documento.PropertySets.Item(CountSec).Name, .valorPadrao = Documento.PropertySets.Item(CountSec).Item(CountProp).Name.ToString, .tipoPropriedade = CType([Enum].Parse(GetType(Main.tiposUnidadesEnum), DicPropriedades.Item(Documento.PropertySets.Item(CountSec).Item(CountProp).Name).ToString, True), Main.tiposUnidadesEnum)}
                        ItemTree.Items.Add(itemcheck)
                    End If
                End If
            Next
            ' Nodes start expanded so every property check box is visible without clicking.
            ItemTree.IsExpanded = True
            StackProp.Children.Add(ItemTree)
        Next

    End Sub

    ''' <summary>
    ''' Reads the IFC header fields from the form into a new ClasseInfoExportIFC; the local is
    ''' assigned inside the delegate and returned after Invoke completes.
    ''' </summary>
    Private Function ColectInfoIFC() As ClasseInfoExportIFC
        Dim ClasseInfo As ClasseInfoExportIFC = Nothing
        Dispatcher.Invoke(New Action(Sub()
                                         Dim Linhas As New ClasseInfoExportIFC
                                         ' The rows of StackPropertiesIFC are read by position: 0
                                         ' is the format, 1 to 8 are project, site, building and
                                         ' storey names with their descriptions. Changing the row
                                         ' order in the markup changes what each field gets.
                                         Linhas.FormatoIFC = CType(DirectCast(StackPropertiesIFC.Children(0), Linha).CmbValor.SelectedIndex, IFCFormtTypeEnum)
                                         Linhas.ifcproject = DirectCast(StackPropertiesIFC.Children(1), Linha).TxtValor.Text
                                         Linhas.ifcprojectDescription = DirectCast(StackPropertiesIFC.Children(2), Linha).TxtValor.Text
                                         Linhas.ifcsite = DirectCast(StackPropertiesIFC.Children(3), Linha).TxtValor.Text
                                         Linhas.ifcsitedescription = DirectCast(StackPropertiesIFC.Children(4), Linha).TxtValor.Text
                                         Linhas.ifcbuilding = DirectCast(StackPropertiesIFC.Children(5), Linha).TxtValor.Text
                                         Linhas.ifcbuildingdescription = DirectCast(StackPropertiesIFC.Children(6), Linha).TxtValor.Text
                                         Linhas.ifcbuildingStorey = DirectCast(StackPropertiesIFC.Children(7), Linha).TxtValor.Text
                                         Linhas.ifcbuildingstoreydescription = DirectCast(StackPropertiesIFC.Children(8), Linha).TxtValor.Text
                                         ' Author and file name come from the Inventor
                                         ' application, not from the form.
                                         Linhas.Autor = Globals.g_inventorApplication.UserName
                                         Linhas.NomeArquivo = DirectCast(Globals.g_inventorApplication.ActiveEditDocument, Inventor.Document).DisplayName
                                         Linhas.VersaoApp = String.Format("Version: {0}", ModuloFuncoes.VersaoApp())
                                         ' Empty unless BtnOk_Click found the UCS filter selected
                                         ' with the define-point box checked.
                                         Linhas.UCSName = NomeUCS
                                         ClasseInfo = Linhas
                                     End Sub))
        Return ClasseInfo
    End Function

    ''' <summary>
    ''' Returns the checked standard properties followed by all custom properties, in the order they
    ''' appear on the form.
    ''' </summary>
    Private Function ColectPropIFC() As List(Of PropriedadeArquivos.ClassePropriedadeArquivos)
        Dim ListaPropArq As New List(Of PropriedadeArquivos.ClassePropriedadeArquivos)
        Dispatcher.Invoke(New Action(Sub()
                                         'Coleta de propriedades padrão para escrever nos arquivos IFC
                                         For Each Item As TreeViewItem In StackProp.Children
                                             ' Only checked boxes are exported;
                                             ' PropriedadeAlterada carries the replacement text
                                             ' typed for that property.
                                             For Each item2 As CheckBox In Item.Items
                                                 If item2.IsChecked Then
                                                     Dim item3 As PropriedadePadrao = CType(item2.Content, PropriedadePadrao)
                                                     ListaPropArq.Add(New PropriedadeArquivos.ClassePropriedadeArquivos With {.PropriedadeDefaut = item3.valorPadrao, .PropriedadeAlterada = item3.txtValor.Text, .TipoPropriedade = item3.tipoPropriedade, .Categoria = item3.Categoria})
                                                 End If
                                             Next
                                         Next

                                         'Coleta de propriedades Customizadas para escrever nos arquivos IFC
                                         For Each PropCustom In VariaveisGerais.geral_PainelCustom.lst_PropriedadesCustom.Children
                                             Dim item3 As PropriedadeCustom = CType(PropCustom, PropriedadeCustom)
                                             ' Custom properties have no separate replacement
                                             ' name, so the default and altered names are both the
                                             ' property's own name.
                                             ListaPropArq.Add(New PropriedadeArquivos.ClassePropriedadeArquivos With {.PropriedadeDefaut = item3.NomePropriedade, .PropriedadeAlterada = item3.NomePropriedade, .TipoPropriedade = item3.tipoPropriedade, .Categoria = item3.Categoria})
                                         Next
                                     End Sub))
        Return ListaPropArq
    End Function

    ''' <summary>
    ''' Shows the result banner: green on success, yellow-green when the report lists excluded
    ''' files, orange when the run was cancelled.
    ''' </summary>
    Private Sub EditTxtProcess(ProcessoAbortado As Boolean)
        Dispatcher.Invoke(New Action(Sub()
                                         ' TimeSpan.Minutes and Seconds are components, not
                                         ' totals. Example: a 3725 s run (1 h 2 min 5 s) is shown
                                         ' as 2 minutes and 5 seconds.
                                         Dim Tempo As TimeSpan = Now.Subtract(TempoProcesso)
                                         borderProcessFinsh.Visibility = Visibility.Visible
                                         If Not ProcessoAbortado Then
                                             ' The file-list panels are the ones ExecutaTrabalho
                                             ' added for excluded files, so any panel means the
                                             ' run finished with errors.
                                             If StackListaArquivos.Children.Count > 0 Then
                                                 borderProcessFinsh.Background = New SolidColorBrush(Colors.GreenYellow)
                                                 txtProcessFinsh.Foreground = New SolidColorBrush(Colors.Black)
                                                 txtProcessFinsh.Text = String.Format("Process completed with errors in {0} minutes and {1} seconds", Tempo.Minutes, Tempo.Seconds)
                                             Else
                                                 borderProcessFinsh.Background = New SolidColorBrush(Colors.Green)
                                                 txtProcessFinsh.Text = String.Format("Process completed in {0} minutes and {1} seconds", Tempo.Minutes, Tempo.Seconds)
                                             End If
                                         Else
                                             borderProcessFinsh.Background = New SolidColorBrush(Colors.Orange)
                                             txtProcessFinsh.Text = "Process aborted!"
                                         End If
                                     End Sub))
    End Sub

    ''' <summary>
    ''' Picking an origin point and translating coordinates are kept exclusive. Click fires only on
    ''' user action, so setting IsChecked from code does not trigger this.
    ''' </summary>
    Private Sub CheckDefinePonto_Click(sender As Object, e As RoutedEventArgs)
        CheckCorrecao.IsChecked = False
    End Sub

    ''' <summary>
    ''' Hides the window so the user can pick in the Inventor view, then reopens it modally with the
    ''' picked coordinates in the labels.
    ''' </summary>
    Private Sub btnGetLocal_Click(sender As Object, e As RoutedEventArgs)
        Win.Hide()
        Dim X As Double = 0
        Dim Z As Double = 0
        Dim Y As Double = 0
        Try
            ' Filter index 0 picks any point and uses its position; index 1 picks a circular edge
            ' and uses the centre of its geometry.
            Select Case cmbFiltro.SelectedIndex
                Case 0
                    Dim Pt As Inventor.VertexProxy = Globals.g_inventorApplication.CommandManager.Pick(Inventor.SelectionFilterEnum.kAllPointEntities, "Pick a point")
                    ' Inventor API lengths are in centimetres; multiplying by 10 gives
                    ' millimetres. Example: a point at X = 2.5 cm shows 25.
                    X = Pt.Point.X * 10
                    Y = Pt.Point.Y * 10
                    Z = Pt.Point.Z * 10
                Case 1
                    Dim Pt As Inventor.EdgeProxy = Globals.g_inventorApplication.CommandManager.Pick(Inventor.SelectionFilterEnum.kPartEdgeCircularFilter, "Pick a circular geometry")
                    X = Pt.Geometry.Center.X * 10
                    Y = Pt.Geometry.Center.Y * 10
                    Z = Pt.Geometry.Center.Z * 10
            End Select
        Catch ex As Exception

        End Try
        ' On any failure in the pick, such as a pick that yields nothing, the empty Catch leaves
        ' all three coordinates at 0.
        lblPosX.Text = CType(X, String)
        lblPosY.Text = CType(Y, String)
        lblPosZ.Text = CType(Z, String)

        ' ShowDialog blocks until the window is closed again.
        Win.ShowDialog()

    End Sub

    ''' <summary>
    ''' Mirror of CheckDefinePonto_Click: turning on translation turns off the picked origin and
    ''' resets its labels to zero.
    ''' </summary>
    Private Sub CheckCorrecao_Click(sender As Object, e As RoutedEventArgs)
        CheckDefinePonto.IsChecked = False
        lblPosX.Text = "0.0000"
        lblPosY.Text = "0.0000"
        lblPosZ.Text = "0.0000"
    End Sub

    Private Sub cmbFiltro_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Index 2 is the UCS filter: the UCS list replaces the pick button.
        If cmbFiltro.SelectedIndex = 2 Then
            cmbUCS.Visibility = Visibility.Visible
            btnGetLocal.Visibility = Visibility.Collapsed
            ' Going through -1 forces a SelectionChanged even if index 0 was already selected, so
            ' cmbUCS_SelectionChanged reloads the labels from the first UCS.
            cmbUCS.SelectedIndex = -1
            cmbUCS.SelectedIndex = 0
        Else
            cmbUCS.Visibility = Visibility.Collapsed
            btnGetLocal.Visibility = Visibility.Visible
            ' Any other filter clears the shown position until a new point is picked.
            lblPosX.Text = "0.0000"
            lblPosY.Text = "0.0000"
            lblPosZ.Text = "0.0000"

        End If
    End Sub

    ''' <summary>
    ''' Shows the origin and orientation angles of the chosen UCS in the position and angle labels.
    ''' </summary>
    Private Sub cmbUCS_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Ignores the -1 step from cmbFiltro_SelectionChanged and cleared selections, which have
        ' no UCS to read.
        If cmbUCS.SelectedIndex = -1 Then Exit Sub
        ' SelectedIndex + 1 turns the 0-based combo index into the 1-based Inventor index; the
        ' combo was filled in collection order in the constructor.
        Dim UCS As Inventor.UserCoordinateSystem = CType(MontagemAtiva.ComponentDefinition.UserCoordinateSystems.Item(cmbUCS.SelectedIndex + 1), Inventor.UserCoordinateSystem)
        'Atualiza Origem
        Dim transformClasse As New ClassTransform With {.ptX = UCS.Origin.Point.X * 10, .ptY = UCS.Origin.Point.Y * 10, .ptZ = UCS.Origin.Point.Z * 10, .AngX = New ClassTransform.ValueAngle With {.Display = ConvertValue(Math.Round(57.29577951308232 * UCS.XAngle.Value, 4)), .Value = UCS.YAxis.Line.Direction.X}, .AngY = New ClassTransform.ValueAngle With {.Display = ConvertValue(Math.Round(57.29577951308232 * UCS.YAngle.Value, 4)), .Value = UCS.YAxis.Line.Direction.Y}, .AngZ = New ClassTransform.ValueAngle With {.Display = ConvertValue(Math.Round(57.29577951308232 * UCS.ZAngle.Value, 4)), .Value = CType(UCS.ZAngle.Value, Double)}}
        ' Positions are in millimetres (centimetres × 10). Angles are converted from radians with
        ' 57.2958 (180/π), rounded to 4 places, then formatted to 3 by ConvertValue; 1.5708 rad
        ' shows as "90.000".
        lblPosX.Text = CType(transformClasse.ptX, String)
        lblPosY.Text = CType(transformClasse.ptY, String)
        lblPosZ.Text = CType(transformClasse.ptZ, String)
        lblAngX.Text = transformClasse.AngX.Display
        lblAngY.Text = transformClasse.AngY.Display
        lblAngZ.Text = transformClasse.AngZ.Display


    End Sub

    Private Sub cmbResolution_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        'Mostra o campo de fator K para Custon------------------------------------------------------------------------------------------------------
        If cmbResolution.SelectedIndex = 5 Then
            ' Index 5 is the custom resolution, the only case where BtnOk_Click reads
            ' txtToleranceConversion.
            StackTolerance.Visibility = Visibility.Visible
        Else
            StackTolerance.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Loads a saved settings file through ModuloSave and writes each value back into the matching
    ''' control.
    ''' </summary>
    Private Sub btnImport_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim OpenFile As New System.Windows.Forms.OpenFileDialog
            ' The dialog shows only the settings file type used by btnExport_Click.
            OpenFile.Filter = "galrivo files (*.rcadata)|*.rcadata"
            OpenFile.FilterIndex = 2
            OpenFile.RestoreDirectory = True

            If OpenFile.ShowDialog() = Forms.DialogResult.OK Then
                ' Handlers are detached while settings are applied. Otherwise setting cmbFiltro
                ' would zero the position labels or reload the first UCS over the imported origin,
                ' and setting cmbResolution would toggle StackTolerance before it is set below. If
                ' anything in this block throws, the catch reattaches them.
                RemoverEventos()
                ' Read errors are caught below and shown in a message box.
                Dim Save As ClasseInfoSave = ModuloSave.LeituraDados(OpenFile.FileName)
                'Imports StackPropertiesIFC---------------------------------------------------------------------------------------------------------
                CType(StackPropertiesIFC.Children(0), Linha).CmbValor.SelectedIndex = CInt(Save.IFCFormat)
                ' Text rows are filled by the same positions ColectInfoIFC reads from, so import
                ' and export round-trip through identical rows.
                CType(StackPropertiesIFC.Children(1), Linha).TxtValor.Text = Save.IFCProject
                CType(StackPropertiesIFC.Children(2), Linha).TxtValor.Text = Save.IFCProjectDescription
                CType(StackPropertiesIFC.Children(3), Linha).TxtValor.Text = Save.IFCSite
                CType(StackPropertiesIFC.Children(4), Linha).TxtValor.Text = Save.IFCSiteDescription
                CType(StackPropertiesIFC.Children(5), Linha).TxtValor.Text = Save.IFCBuilding
                CType(StackPropertiesIFC.Children(6), Linha).TxtValor.Text = Save.IFCBuildingDescrption
                CType(StackPropertiesIFC.Children(7), Linha).TxtValor.Text = Save.IFCBuildingStorey
                CType(StackPropertiesIFC.Children(8), Linha).TxtValor.Text = Save.IFCBuildingStoreyDescrption
                'NomeAbaPropriedades---------------------------------------------------------------------------------------------------------
                CType(GridProp.Children(0), Linha).TxtValor.Text = Save.IFCTabName

                'Import Propriedades Padrões-------------------------------------------------------------------------------------------------
                For Each Item As TreeViewItem In StackProp.Children
                    For Each item2 As CheckBox In Item.Items
                        ' With no saved standard properties the inner loop exits at once, so no
                        ' boxes are changed.
                        If Save.IFCPropertiesStandard Is Nothing Then Exit For
                        ' Find returns the first saved entry whose name equals this box's property
                        ' name, or Nothing.
                        Dim Propriedade As ClasseInfoSave.IFCPropStandard = Save.IFCPropertiesStandard.Find(Function(x) x.Name = CType(item2.Content, PropriedadePadrao).valorPadrao)
                        If Propriedade IsNot Nothing Then
                            ' A row is filled and checked only when the saved name equals the
                            ' property name both as stored and with '-' turned into ' '. Boxes
                            ' with no matching entry keep their current state.
                            If CType(item2.Content, PropriedadePadrao).valorPadrao.Equals(Propriedade.Name.Replace("-", " ")) Then
                                CType(item2.Content, PropriedadePadrao).txtValor.Text = Propriedade.Value
                                item2.IsChecked = True
                            End If
                        End If
                    Next
                Next

                'Import Propriedades Custom--------------------------------------------------------------------------------------------------
                Dim PainelCustomForm As PainelCustom = CType(StackPropCustom.Children(0), PainelCustom)
                ' Saved custom properties are added to whatever rows the panel already holds.
                If Save.IFCPropertiesCustom IsNot Nothing Then
                    For Each PropCustom In Save.IFCPropertiesCustom
                        PainelCustomForm.addLinha(PropCustom.Name, PropCustom.Type)
                    Next
                End If

                'Import Correção Coordenada---------------------------------------------------------------------------------------------------
                CheckCorrecao.IsChecked = False
                ' The box is cleared first and checked only when a transform was saved, matching
                ' btnExport_Click, which saves a transform only for a checked box.
                If Save.IFCTransform IsNot Nothing Then
                    CheckCorrecao.IsChecked = True
                    txt_TranslacaoX.Text = Save.IFCTransform.X
                    txt_TranslacaoY.Text = Save.IFCTransform.Y
                    txt_TranslacaoZ.Text = Save.IFCTransform.Z
                    cmbEixoRotacao.Text = Save.IFCTransform.RotAxis
                    txt_AngRotacao.Text = Save.IFCTransform.RotValue
                End If
                'Import Definição ponto de origem---------------------------------------------------------------------------------------------
                CheckDefinePonto.IsChecked = False
                If Save.IFCAssemblyOrigem IsNot Nothing Then
                    CheckDefinePonto.IsChecked = True
                    lblPosX.Text = Save.IFCAssemblyOrigem.X
                    lblPosY.Text = Save.IFCAssemblyOrigem.Y
                    lblPosZ.Text = Save.IFCAssemblyOrigem.Z
                    ' Set while handlers are detached, so the imported position in the labels is
                    ' not zeroed or replaced by a UCS origin.
                    cmbFiltro.Text = Save.IFCAssemblyOrigem.Filter
                End If
                'Import Resolução------------------------------------------------------------------------------------------------------------
                cmbResolution.Text = Save.Resolution
                ' StackTolerance is toggled here by hand because its handler is detached; "Custom"
                ' must match the text of the custom resolution entry.
                If Save.Resolution = "Custom" Then
                    StackTolerance.Visibility = Visibility.Visible
                Else
                    StackTolerance.Visibility = Visibility.Collapsed
                End If
                ' The tolerance is written back as text under the current culture's number format.
                txtToleranceConversion.Text = CType(Save.Tolerance, String)
                'Import Visibilidade de Elementos---------------------------------------------------------------------------------------------
                CheckPhanton.IsChecked = Save.IncludePhanton
                CheckHidden.IsChecked = Save.IncludeHiden
                CheckReference.IsChecked = Save.IncludeReference
                CheckWorkSurface.IsChecked = Save.IncludeSurface
                CheckMaterialLayer.IsChecked = Save.IncludeMaterialLayer
                CheckIncludeBuildingStorey.IsChecked = Save.IncludeBuildingStorey
                cmbColorsModel.Text = Save.ConversionType
                ' Handlers are reattached only after every imported value is in place.
                CriarEventos()
            End If
        Catch ex As Exception
            ' Detached first, so they are attached once whether or not the error came before
            ' RemoverEventos.
            RemoverEventos()
            CriarEventos()
            ' Shows the exception message in a critical message box; controls set before the error
            ' keep their imported values.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "galriVo Export IFC")
        End Try
    End Sub

    ''' <summary>
    ''' Saves the form's settings through ModuloSave in the shape btnImport_Click reads back.
    ''' </summary>
    Private Sub btnExport_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim SaveFile As New System.Windows.Forms.SaveFileDialog
            SaveFile.Filter = "galrivo files (*.rcadata)|*.rcadata"
            SaveFile.FilterIndex = 2
            SaveFile.RestoreDirectory = True

            If SaveFile.ShowDialog() = Forms.DialogResult.OK Then
                'Define propriedades padrões a serem exportadas---------------------------------------------------------------
                Dim ListPropStandard As New List(Of ClasseInfoSave.IFCPropStandard)
                ' Only checked standard properties are saved, each with the replacement text typed
                ' for it.
                For Each Item As TreeViewItem In StackProp.Children
                    For Each item2 As CheckBox In Item.Items
                        If item2.IsChecked Then
                            Dim Item3 As PropriedadePadrao = CType(item2.Content, PropriedadePadrao)
                            ' Spaces in property names are saved as hyphens; btnImport_Click
                            ' compares names with hyphens turned back into spaces.
                            ListPropStandard.Add(New ClasseInfoSave.IFCPropStandard() With {.Name = Item3.valorPadrao.Replace(" ", "-"), .Value = Item3.txtValor.Text})
                        End If
                    Next
                Next
                'Define propriedades Custom a serem exportadas
                Dim ListPropCustom As New List(Of ClasseInfoSave.IFCPropCustom)
                ' All custom rows are saved, with the type converted to text.
                Dim PainelCustomForm As PainelCustom = CType(StackPropCustom.Children(0), PainelCustom)
                For Each PropCustom In PainelCustomForm.lst_PropriedadesCustom.Children
                    Dim Item3 As PropriedadeCustom = CType(PropCustom, PropriedadeCustom)
                    ListPropCustom.Add(New ClasseInfoSave.IFCPropCustom With {.Name = Item3.NomePropriedade.Replace(" ", "-"), .Type = CType(Item3.tipoPropriedade, String)})
                Next

                'Define tranformações na geomtrias do IFC---------------------------------------------------------------------
                Dim Trans As ClasseInfoSave.IFCTrans = Nothing
                ' Left as Nothing when unchecked, which btnImport_Click reads as translation off.
                If CheckCorrecao.IsChecked Then Trans = New ClasseInfoSave.IFCTrans With {.X = txt_TranslacaoX.Text, .Y = txt_TranslacaoY.Text, .Z = txt_TranslacaoZ.Text, .RotAxis = cmbEixoRotacao.Text, .RotValue = txt_AngRotacao.Text}
                'Define origem do IFC-----------------------------------------------------------------------------------------
                Dim Orig As ClasseInfoSave.IFCOrigem = Nothing
                ' Left as Nothing when unchecked; the shown position and the filter text are saved
                ' as text.
                If CheckDefinePonto.IsChecked Then Orig = New ClasseInfoSave.IFCOrigem With {.X = lblPosX.Text, .Y = lblPosY.Text, .Z = lblPosZ.Text, .Filter = cmbFiltro.Text}
                'Coleta Todos os Dados a serem exportados
                Dim ClasseSalva As ClasseInfoSave = New ClasseInfoSave With {.IFCFormat = CType(StackPropertiesIFC.Children(0), Linha).CmbValor.SelectedIndex, .IFCProject = CType(StackPropertiesIFC.Children(1), Linha).TxtValor.Text, .IFCProjectDescription = CType(StackPropertiesIFC.Children(2), Linha).TxtValor.Text, .IFCSite = CType(StackPropertiesIFC.Children(3), Linha).TxtValor.Text, .IFCSiteDescription = CType(StackPropertiesIFC.Children(4), Linha).TxtValor.Text, .IFCBuilding = CType(StackPropertiesIFC.Children(5), Linha).TxtValor.Text, .IFCBuildingDescrption = CType(StackPropertiesIFC.Children(6), Linha).TxtValor.Text, .IFCBuildingStorey = CType(StackPropertiesIFC.Children(7), Linha).TxtValor.Text, .IFCBuildingStoreyDescrption = CType(StackPropertiesIFC.Children(8), Linha).TxtValor.Text, .IncludeBuildingStorey = CheckIncludeBuildingStorey.IsChecked, .IFCPropertiesStandard = ListPropStandard, .IFCPropertiesCustom = ListPropCustom, .IFCTabName = CType(GridProp.Children(0), Linha).TxtValor.Text, .IFCTransform = Trans, .IFCAssemblyOrigem = Orig, .IncludeHiden = CheckHidden.IsChecked, .IncludePhanton = CheckPhanton.IsChecked, .IncludeReference = CheckReference.IsChecked, .IncludeSurface = CheckWorkSurface.IsChecked, .IncludeMaterialLayer = CheckMaterialLayer.IsChecked, .Tolerance = CType(txtToleranceConversion.Text.Replace(".", System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator), Double), .ConversionType = cmbColorsModel.Text, .Resolution = cmbResolution.Text}
                'Envia salva para o serizalizador
                ModuloSave.SalvarDados(SaveFile.FileName, ClasseSalva)
            End If
        Catch ex As Exception
            ' Any failure, including tolerance text that does not convert to a number, is caught
            ' and shown in a message box instead of a partial save.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "galriVo Export IFC")
        End Try
    End Sub

    ''' <summary>
    ''' Shows only the mapping rows whose occurrence name contains the filter text, ignoring case.
    ''' </summary>
    Private Sub txtFilterElement_TextChanged(sender As Object, e As TextChangedEventArgs)
        ' Empty text matches every name anyway, so the loop below also shows all rows in that
        ' case.
        If txtFilterElement.Text = "" Then
            For Each Textblock In StackElementos.Children
                DirectCast(Textblock, Linha).Visibility = Visibility.Visible
            Next
        End If
        For Each Textblock In StackElementos.Children
            Dim valor As Linha = Textblock
            ' Example: filter "bolt" keeps "Bolt:1" and "Anchor_Bolt:2" visible and collapses
            ' "Plate:1".
            If Not valor.Nome.ToLower.Contains(txtFilterElement.Text.ToLower) Then
                valor.Visibility = Visibility.Collapsed
            Else
                valor.Visibility = Visibility.Visible
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sets the chosen entity on visible rows only, so filtering first limits the change to the
    ''' matching occurrences.
    ''' </summary>
    Private Sub btnApplyElement_Click(sender As Object, e As RoutedEventArgs)
        For Each lin In StackElementos.Children
            Dim linha As Linha = lin
            If linha.Visibility = Visibility.Visible Then
                linha.CmbValor.Text = cmbElement.Text
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fills the mapping rows on demand instead of in the constructor.
    ''' </summary>
    Private Sub btnListItens_Click(sender As Object, e As RoutedEventArgs)
        ListarOcorrencias()
    End Sub

    ''' <summary>
    ''' Builds an HTML report of the last run's steps and excluded files, saves it in the temp
    ''' folder and opens it.
    ''' </summary>
    Private Sub btnExportRelat_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim HTML As String
            ' Header with run time, app version and the assembly's display name.
            HTML = "<h1 style=font-size:20px;>galriVo Tecnologia - Export IFC</h1>"
            HTML = HTML + "<ul>"
            HTML = HTML + String.Format("<li>Log Date: {0}</li>", Now)
            HTML = HTML + String.Format("<li>Version App: {0}</li>", ModuloFuncoes.VersaoApp())
            HTML = HTML + String.Format("<li>Document File: {0}</li>", MontagemAtiva.DisplayName)
            HTML = HTML + "</ul>"

            ' The steps table is written only when StackSteps has children, and lists the text of
            ' each step line shown on the form.
            If StackSteps.Children.Count > 0 Then
                HTML = HTML + "<table cellpadding='5' cellspacing='0' style='border: 1px solid #ccc;font-size: 9pt;font-family:arial'>"
                HTML = HTML + "<tr>"
                HTML = HTML + "<th style='background-color: #B8DBFD;border: 1px solid #ccc; text-align: left'>Steps</th>"
                HTML = HTML + "</tr>"
                For Each items2 As TextBlock In StackListaSteps.Children
                    HTML = HTML + "<tr>"
                    HTML = HTML + "<td>" + items2.Text + "</td>"
                    HTML = HTML + "</tr>"
                Next
                HTML = HTML + "</table>"
            End If
            'Recolhe Lista de arquivos excluidos para o relatorio
            HTML = HTML + "<br/>"
            ' The "Alert Files" header is always written; its table follows only when excluded
            ' files exist.
            HTML = HTML + "<th style='background-color: #B8DBFD;border: 1px solid #ccc; text-align: left'>Alert Files</th>"

            ' One table row per PainelReport that ExecutaTrabalho added, with the element and the
            ' reason.
            If StackListaArquivos.Children.Count > 0 Then
                HTML = HTML + "<table cellpadding='5' cellspacing='0' style='border: 1px solid #ccc;font-size: 9pt;font-family:arial'>"
                HTML = HTML + "<tr>"
                HTML = HTML + "<th style='background-color: #B8DBFD;border: 1px solid #ccc; text-align: left'>Element</th>"
                HTML = HTML + "<th style='background-color: #B8DBFD;border: 1px solid #ccc; text-align: left'>Reason</th>"
                HTML = HTML + "</tr>"

                For Each items As PainelReport In StackListaArquivos.Children
                    HTML = HTML + "<tr>"
                    HTML = HTML + "<td>" + items.ifcelemento + "</td>"
                    HTML = HTML + "<td>" + items.erroMotivo + "</td>"
                    HTML = HTML + "</tr>"
                Next
                HTML = HTML + "</table>"
            End If

            ' Reports go to a fixed folder under the user's temp directory, created on first use.
            Dim TempDirPath As String = String.Format("{0}\galriVo Export IFC", My.Computer.FileSystem.SpecialDirectories.Temp)
            If Not System.IO.Directory.Exists(TempDirPath) Then System.IO.Directory.CreateDirectory(TempDirPath)
            ' Named after the assembly, so a new report for the same assembly replaces the
            ' previous one.
            Dim FileName As String = String.Format("{0}\{1}.htm", TempDirPath, MontagemAtiva.DisplayName)
            System.IO.File.WriteAllText(FileName, HTML)
            ' Opens the .htm file with the program associated with that extension.
            Process.Start(FileName)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "galriVo - Export IFC")
        End Try
    End Sub

    ''' <summary>
    ''' Enables BtnOk and shows black text only when the tolerance is a number above zero; otherwise
    ''' BtnOk is disabled and the text turns red.
    ''' </summary>
    Private Sub txtToleranceConversion_TextChanged(sender As Object, e As TextChangedEventArgs)
        Dim Enabled As Boolean = False
        Try
            Dim isNumeric As Double = 0
            ' The first check uses the current culture as typed; the value actually compared is
            ' parsed after '.' is rewritten as that culture's separator, as in BtnOk_Click.
            If (Double.TryParse(txtToleranceConversion.Text, isNumeric)) Then
                Dim VirgPt As String
                VirgPt = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator
                Dim TxtfatorK As String = txtToleranceConversion.Text.Replace(".", VirgPt)
                Dim NewToler As Double = Double.Parse(TxtfatorK, System.Globalization.CultureInfo.CurrentCulture)
                ' Zero and negative values are refused, so "0" and "-1" both disable BtnOk.
                If NewToler > 0 Then
                    Enabled = True
                Else
                    Enabled = False
                End If
            Else
                Enabled = False
            End If
        Catch ex As Exception
            Enabled = False
        End Try

        If Enabled Then
            ' The Nothing check skips calls made before BtnOk is connected, such as while the
            ' markup is still loading.
            If BtnOk IsNot Nothing Then
                BtnOk.IsEnabled = True
                txtToleranceConversion.Foreground = New SolidColorBrush(Colors.Black)
            End If
        Else
            If BtnOk IsNot Nothing Then
                BtnOk.IsEnabled = False
                txtToleranceConversion.Foreground = New SolidColorBrush(Colors.Red)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens a web page in the default browser.
    ''' </summary>
    Private Sub btnMetodo_Click(sender As Object, e As RoutedEventArgs)
        Process.Start("https://www.vendor.example/services/export-ifc")
    End Sub

    ''' <summary>
    ''' Opens the same page as btnMetodo_Click when the update notice is clicked.
    ''' </summary>
    Private Sub BordaInfoVersion_MouseDown(sender As Object, e As Input.MouseButtonEventArgs)
        Process.Start("https://www.vendor.example/services/export-ifc")
    End Sub

    ''' <summary>
    ''' Formats to three decimals and turns a decimal comma into a dot, so "12,346" and "12.346"
    ''' both come out as "12.346" whatever the culture.
    ''' </summary>
    Private Function ConvertValue(Valor As Double) As String
        Return Format(Valor, "#0.000").Replace(",", ".")
    End Function

    ''' <summary>
    ''' Maps the export assembly check box to the export definition stored in
    ''' ModuleGeral.ClassConfig.
    ''' </summary>
    Private Function DefineExportDefinition(AssemblyDefinition As Boolean) As ClassConfigExport.ExportDefinition
        If AssemblyDefinition Then
            Return ClassConfigExport.ExportDefinition.Assembly
        Else
            Return ClassConfigExport.ExportDefinition.Model
        End If
    End Function

    ''' <summary>
    ''' Shows the work-surface options and a grey background while the box is checked, and hides
    ''' them otherwise.
    ''' </summary>
    Private Sub CheckWorkSurface_Checked(sender As Object, e As RoutedEventArgs)
        If CheckWorkSurface.IsChecked = True Then
            StackRadioWS.Visibility = Visibility.Visible
            StackSurface.Background = New SolidColorBrush(Colors.LightGray)
        Else
            StackRadioWS.Visibility = Visibility.Collapsed
            StackSurface.Background = New SolidColorBrush(Colors.Transparent)
        End If
    End Sub

End Class
