''' <summary>
''' How the geometry is read: in the top assembly's coordinates (Assembly) or in each part's own,
''' placed by its occurrence (Model); Precision is the number of decimals kept, 5 keeping all.
''' </summary>
Public Class ClassConfigExport
    Public Enum ExportDefinition
        Assembly
        Model
    End Enum

    Public Property ExportDef As ExportDefinition
    Public Property Precision As Integer
End Class
