' Shows one report entry. Setting ifcelemento or erroMotivo stores the value and puts it in its
' text box, and reading either one returns the stored value.
Imports System.Windows.Controls

Public Class PainelReport
    Dim elemeto As String
    Dim motivo As String

    Public Property ifcelemento As String
        Set(value As String)
            elemeto = value
            txtElement.Text = value
        End Set
        Get
            Return elemeto
        End Get
    End Property

    Public Property erroMotivo As String
        Get
            Return motivo
        End Get
        Set(value As String)
            motivo = value
            txtMotivo.Text = value
        End Set
    End Property
End Class
