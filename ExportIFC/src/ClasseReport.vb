' Holds one run report: its date, the files left out with the reason for each, and timestamped
' steps that ReportStep in Funcoes appends in call order.
Imports Export_IFC.Funcoes
Imports System.Windows.Forms

Public Class ClasseReport
    Public Property DataRelatorio As DateTime
    Public Property ListaArquivosExcluidos As New List(Of ArquivosExcluidos)()
    Public Property ListaSteps As New List(Of Steps)()

    Public Class ArquivosExcluidos
        Public Property Nome As String
        Public Property Motivo As String
    End Class

    Public Class Steps
        Public Property Description As String
        Public Property Time As DateTime
    End Class
End Class
