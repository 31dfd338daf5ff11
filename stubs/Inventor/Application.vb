' Stand-in for Autodesk Inventor's API, namespace Inventor. Inventor is a CAD system and is not
' rebuilt: this holds only the types and members that the add-in calls. Plain data sits in
' properties; the ribbons, their buttons and the ribbon reset work as the host does them.
' Inventor's collections count from 1.

''' <summary>The interface that Inventor calls on an add-in it loads.</summary>
Public Interface ApplicationAddInServer
    Sub Activate(addInSiteObject As ApplicationAddInSite, firstTime As Boolean)
    Sub Deactivate()
    ReadOnly Property Automation As Object
    Sub ExecuteCommand(commandID As Integer)
End Interface

Public Class ApplicationAddInSite
    Public Property Application As Application
End Class

Public Class Application
    Public Property UserInterfaceManager As New UserInterfaceManager
    Public Property CommandManager As New CommandManager
    Public Property SoftwareVersion As New SoftwareVersion
    Public Property TransientGeometry As New TransientGeometry
    Public Property ActiveDocument As Document
    Public Property ActiveEditDocument As Document
    Public Property UserName As String = Environment.UserName
    Public Property ComparisonVersion As String = "29.0"
End Class

Public Class SoftwareVersion
    Public Property DisplayName As String = "2025"
End Class

Public Class NameValueMap
End Class

Public Enum SelectionFilterEnum
    kAllPointEntities
    kPartEdgeCircularFilter
End Enum

Public Enum CommandTypesEnum
    kNonShapeEditCmdType
End Enum

Public Class CommandManager
    Public Property ControlDefinitions As New ControlDefinitions

    ''' <summary>Waits for the user's pick in the graphics window; with no user here the pick is
    ''' aborted, as Escape aborts it, and gives Nothing.</summary>
    Public Function Pick(Filter As SelectionFilterEnum, PromptText As String) As Object
        Return Nothing
    End Function
End Class

Public Class ControlDefinitions
    Public Function AddButtonDefinition(DisplayName As String, InternalName As String, Classification As CommandTypesEnum,
                                        Optional ClientId As String = "") As ButtonDefinition
        Return New ButtonDefinition With {.DisplayName = DisplayName, .ClientId = ClientId}
    End Function
End Class

Public Class ButtonDefinition
    Public Property DisplayName As String
    Public Property ClientId As String
    Public Event OnExecute(Context As NameValueMap)

    ''' <summary>What Inventor does when the button is pressed.</summary>
    Public Sub Execute()
        RaiseEvent OnExecute(New NameValueMap)
    End Sub
End Class
