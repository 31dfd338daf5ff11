' Collects the names of user-defined properties from the documents referenced by the active
' assembly and shows them as a sorted list of checkboxes for the user to pick. The constructor
' starts a background thread that passes each referenced document to PreencheLista. PreencheLista
' reads each file once, keeps Lista sorted and inserts a matching row into ListaProp through the
' dispatcher. When the walk ends, the UI thread enables OK and hides the progress bar. OK copies
' the checked names into ListaCustom and closes the owning window, so callers read ListaCustom
' after it closes.
Imports System.Windows.Controls
Imports Inventor
Imports System.Threading

Public Class WindowPropCustom
    ''' <summary>
    ''' Filled only by Button_Click, with the checked names in the order of the rows.
    ''' </summary>
    Public ListaCustom As New List(Of String)
    ''' <summary>
    ''' Sorted list of the names already shown; a name's index here equals its row index in
    ''' ListaProp, which keeps the two aligned.
    ''' </summary>
    Private Lista As List(Of String)
    ''' <summary>
    ''' Names of the files or virtual components already read, so PreencheLista skips repeats.
    ''' </summary>
    Private ListaParalelaArquivos As New List(Of String)
    '
    Private Win As Windows.Window
    Public Sub New(ByVal Window As Windows.Window)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Win = Window
        'Tarefa paralela
        Dim t As New Threading.Thread(Sub()
                                          Lista = New List(Of String)
                                          Dim Doc As AssemblyDocument = Globals.g_inventorApplication.ActiveEditDocument
                                          For Each Document As Inventor.Document In Doc.AllReferencedDocuments
                                              PreencheLista(Document.PropertySets, Document.FullFileName)
                                          Next

                                          ' Controls are touched only through the dispatcher
                                          ' because they belong to the UI thread; Invoke waits, so
                                          ' the count includes every row added before it.
                                          ListaProp.Dispatcher.Invoke(New Action(Sub()
                                                                                     Me.Win.Title = "Custom Properties"
                                                                                     txtQt.Text = String.Format("{0} Properties", ListaProp.Children.Count)
                                                                                     CheckAll.Content = "Select All"
                                                                                     Me.btnOk.IsEnabled = True

                                                                                     Me.BarraProgresso.Visibility = Windows.Visibility.Collapsed
                                                                                 End Sub))
                                      End Sub)
        ' A background thread does not keep the process alive after the window closes.
        t.IsBackground = True
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
    End Sub
    ''' <summary>
    ''' Monta a lista
    ''' </summary>
    ''' <param name="Doc"></param>
    Private Sub ListaTarefas(ByVal Doc As Inventor.Document)
        ' Any exception ends the walk of this document and its remaining occurrences without a
        ' report.
        Try
            'Lista sem repetir (modo até mais simples e direto, mas mais lento)
            PreencheLista(Doc.PropertySets, Doc.FullFileName)
            ' Suppressed occurrences are skipped; assembly occurrences recurse into each
            ' sub-occurrence's document.
            For Each Occ As ComponentOccurrence In Doc.ComponentDefinition.Occurrences
                If Not Occ.Suppressed Then
                    Select Case Occ.Definition.Type
                        Case ObjectTypeEnum.kVirtualComponentDefinitionObject
                            PreencheLista(Occ.Definition.PropertySets, Occ.Definition.DisplayName)
                        Case ObjectTypeEnum.kAssemblyComponentDefinitionObject
                            PreencheLista(Occ.Definition.Document.PropertySets, Occ.Definition.Document.FullFileName)
                            For Each SubOcc As ComponentOccurrence In Occ.SubOccurrences
                                ListaTarefas(SubOcc.Definition.Document)
                            Next
                        Case ObjectTypeEnum.kPartComponentDefinitionObject
                            PreencheLista(Occ.Definition.Document.PropertySets, Occ.Definition.Document.FullFileName)
                    End Select
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub
    Private Sub PreencheLista(ByVal PropertSetDoc As PropertySets, ByVal NomeArquivo As String)
        ' Each file is read once. Callers pass the full file name, so documents of the same name in
        ' different folders are both read; a virtual component has no file and passes its name.
        If ListaParalelaArquivos.Contains(NomeArquivo) Then Return
        ListaParalelaArquivos.Add(NomeArquivo)
        '
        'Procura nome de sistema se existir e adiciona
        '
        For Each PropInvDoc As Inventor.Property In PropertSetDoc.Item("Inventor User Defined Properties")
            If Not Lista.Contains(PropInvDoc.DisplayName) Then
                Lista.Add(PropInvDoc.DisplayName)
                Lista.Sort()
                ' Example: with Lista holding "A" and "C", adding "B" sorts to A, B, C, so ii is 1
                ' and the new row goes between the rows for A and C.
                Dim ii As Integer = Lista.FindIndex(Function(x) x.Equals(PropInvDoc.DisplayName))
                '
                ListaProp.Dispatcher.Invoke(New Action(Sub()
                                                           Dim sp As New StackPanel
                                                           sp.Orientation = Orientation.Horizontal
                                                           '
                                                           sp.Children.Add(New CheckBox)
                                                           sp.Children.Add(New TextBlock With {.Text = PropInvDoc.DisplayName})
                                                           ' Inserting at ii keeps row order equal to Lista
                                                           ' order, and the synchronous Invoke means the next
                                                           ' insert already sees this row.
                                                           Me.ListaProp.Children.Insert(ii, sp)
                                                       End Sub))
            End If
        Next

    End Sub
    Private Sub Button_Click(sender As Object, e As Windows.RoutedEventArgs)
        ' Each child is a StackPanel built in PreencheLista, with the CheckBox at index 0 and the
        ' TextBlock at index 1.
        For Each it As StackPanel In ListaProp.Children
            Dim ca As CheckBox = it.Children(0)
            Dim te As TextBlock = it.Children(1)
            If ca.IsChecked Then ListaCustom.Add(te.Text)
        Next
        Win.Close()
    End Sub

    Private Sub CheckBox_Checked(sender As Object, e As Windows.RoutedEventArgs)
        ' Both handlers pass CheckAll's new state, so checking it checks every row and unchecking
        ' it clears every row.
        MarcaItens(CheckAll.IsChecked.Value)
    End Sub

    Private Sub CheckBox_Unchecked(sender As Object, e As Windows.RoutedEventArgs)
        MarcaItens(CheckAll.IsChecked.Value)
    End Sub
    Private Sub MarcaItens(ByVal Valor As Boolean)
        For Each it As StackPanel In ListaProp.Children
            Dim ca As CheckBox = it.Children(0)
            ca.IsChecked = Valor
        Next
    End Sub
End Class
