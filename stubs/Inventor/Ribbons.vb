' Stand-in for Inventor's ribbons (see Application.vb): the host's ribbons, with the tabs, panels
' and buttons that add-ins put on them, and the ribbon reset.

Public Enum InterfaceStyleEnum
    kClassicInterface
    kRibbonInterface
End Enum

Public Class UserInterfaceManager
    Public Property InterfaceStyle As InterfaceStyleEnum = InterfaceStyleEnum.kRibbonInterface
    Public Property UserInterfaceEvents As New UserInterfaceEvents
    Private ReadOnly ListaRibbons As New List(Of Ribbon) From {
        New Ribbon With {.InternalName = "ZeroDoc"}, New Ribbon With {.InternalName = "Part"},
        New Ribbon With {.InternalName = "Assembly"}, New Ribbon With {.InternalName = "Drawing"}}

    Public ReadOnly Property Ribbons(InternalName As String) As Ribbon
        Get
            ' An internal name that is not found gives Nothing in this stub, unlike Inventor,
            ' which throws.
            Return ListaRibbons.Find(Function(r) r.InternalName = InternalName)
        End Get
    End Property

    ''' <summary>The user's ribbon reset: takes off every tab, panel and button that an add-in
    ''' put on the ribbons, then tells the add-ins so that they can put theirs back.</summary>
    Public Sub ResetRibbonInterface()
        For Each rbn In ListaRibbons
            rbn.RibbonTabs.Lista.RemoveAll(Function(t) t.ClientId <> "")
            For Each rbnTab In rbn.RibbonTabs
                rbnTab.RibbonPanels.Lista.RemoveAll(Function(p) p.ClientId <> "")
                For Each rbnPanel In rbnTab.RibbonPanels
                    rbnPanel.CommandControls.Lista.RemoveAll(Function(c) c.ControlDefinition.ClientId <> "")
                Next
            Next
        Next
        UserInterfaceEvents.RaiseReset()
    End Sub
End Class

Public Class UserInterfaceEvents
    Public Event OnResetRibbonInterface(Context As NameValueMap)

    Friend Sub RaiseReset()
        RaiseEvent OnResetRibbonInterface(New NameValueMap)
    End Sub
End Class

''' <summary>A collection that counts from 1, as Inventor's do.</summary>
Public Class ColecaoInventor(Of T)
    Implements IEnumerable(Of T)
    Friend ReadOnly Lista As New List(Of T)

    Public ReadOnly Property Count As Integer
        Get
            Return Lista.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(Index As Integer) As T
        Get
            Return Lista(Index - 1)
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Return Lista.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Lista.GetEnumerator()
    End Function
End Class

Public Class Ribbon
    Public Property InternalName As String
    Public Property RibbonTabs As New RibbonTabs
End Class

Public Class RibbonTabs
    Inherits ColecaoInventor(Of RibbonTab)

    Public Function Add(DisplayName As String, InternalName As String, ClientId As String, TargetTab As String,
                        InsertBeforeTargetTab As Boolean, Contextual As Boolean) As RibbonTab
        ' This stub ignores TargetTab, InsertBeforeTargetTab and Contextual and always puts the
        ' tab last. Inventor instead places the new tab before or after the target tab.
        Dim tab As New RibbonTab With {.DisplayName = DisplayName, .InternalName = InternalName, .ClientId = ClientId}
        Lista.Add(tab)
        Return tab
    End Function
End Class

Public Class RibbonTab
    Public Property DisplayName As String
    Public Property InternalName As String
    Public Property ClientId As String
    Public Property RibbonPanels As New RibbonPanels
End Class

Public Class RibbonPanels
    Inherits ColecaoInventor(Of RibbonPanel)

    Public Function Add(DisplayName As String, InternalName As String, ClientId As String) As RibbonPanel
        Dim panel As New RibbonPanel With {.DisplayName = DisplayName, .InternalName = InternalName, .ClientId = ClientId}
        Lista.Add(panel)
        Return panel
    End Function
End Class

Public Class RibbonPanel
    Public Property DisplayName As String
    Public Property InternalName As String
    Public Property ClientId As String
    Public Property CommandControls As New CommandControls
End Class

Public Class CommandControls
    Inherits ColecaoInventor(Of CommandControl)

    Public Function AddButton(ButtonDefinition As ButtonDefinition, UseLargeIcon As Boolean, ShowText As Boolean) As CommandControl
        Dim control As New CommandControl With {.ControlDefinition = ButtonDefinition}
        Lista.Add(control)
        Return control
    End Function
End Class

Public Class CommandControl
    Public Property ControlDefinition As ButtonDefinition
End Class
