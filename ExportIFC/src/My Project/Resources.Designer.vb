'------------------------------------------------------------------------------
' The add-in's text resources (My Project/Resources.resx).
'------------------------------------------------------------------------------
Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("Export_IFC.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>The IFC entities offered for an occurrence, one a line.</summary>
        Friend ReadOnly Property EntidadesIFC() As String
            Get
                Return ResourceManager.GetString("EntidadesIFC")
            End Get
        End Property

        ''' <summary>The standard properties offered, one "Name|Type" a line: an Inventor property
        ''' name and a Main.tiposUnidadesEnum member.</summary>
        Friend ReadOnly Property MapProperties() As String
            Get
                Return ResourceManager.GetString("MapProperties")
            End Get
        End Property
    End Module
End Namespace
