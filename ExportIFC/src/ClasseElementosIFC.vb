''' <summary>
''' The IFC entity chosen for an occurrence in the Assign Element IFC tab, by occurrence name.
''' </summary>
Public Class ClasseElementosIFC
    Public Property Name As String
    Public Property IFCElement As String
End Class
