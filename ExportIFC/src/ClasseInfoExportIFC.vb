''' <summary>
''' What the export window gives Metodos: the schema, the names and descriptions of project, site,
''' building and storey, and the file header's author, file name and version.
''' </summary>
Public Class ClasseInfoExportIFC
    Public Property FormatoIFC As IFCFormtTypeEnum
    Public Property ifcproject As String
    Public Property ifcprojectDescription As String
    Public Property ifcsite As String
    Public Property ifcsitedescription As String
    Public Property ifcbuilding As String
    Public Property ifcbuildingdescription As String
    Public Property ifcbuildingStorey As String
    Public Property ifcbuildingstoreydescription As String
    Public Property Autor As String
    Public Property NomeArquivo As String
    Public Property VersaoApp As String
    Public Property UCSName As String
End Class
