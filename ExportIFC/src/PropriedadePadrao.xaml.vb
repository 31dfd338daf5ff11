Imports System.Windows.Controls
''' <summary>
''' Lógica interna para PropriedadePadrao.xaml
''' </summary>
Public Class PropriedadePadrao
    ''' <summary>
    ''' Categoria da propriedade
    ''' </summary>
    Public Property Categoria As String
    ''' <summary>
    ''' Contem o valor se o mesmo foi modificado
    ''' </summary>
    Public Property checkControle As CheckBox
    ''' <summary>
    ''' Valor Padrão
    ''' </summary>
    Public Property valorPadrao() As String
        Get
            Return _valorPadrao
        End Get
        Set(value As String)
            _valorPadrao = value
            ' The default is stored before the text is set, so the TextChanged this raises sees a
            ' match and paints the text black instead of marking it changed.
            txtValor.Text = value
        End Set
    End Property
    Private _valorPadrao As String
    Private _tipo As Main.tiposUnidadesEnum
    ''' <summary>
    ''' Tipo da Propriedade
    ''' </summary>
    Public Property tipoPropriedade As Main.tiposUnidadesEnum
        Get
            Return _tipo
        End Get
        Set(value As Main.tiposUnidadesEnum)
            _tipo = value
        End Set
    End Property

    Private txtOriginal As TextBox
    Private Sub txtValor_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtValor.TextChanged
        ' txtOriginal is txtValor itself, so this compares the current text with the default.
        ' Going back to the default only restores black; the check box stays ticked.
        If txtOriginal.Text <> _valorPadrao Then
            txtValor.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Blue)
            ' checkControle must be assigned before the text can differ from the default.
            _checkControle.IsChecked = True
        Else
            txtValor.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Black)
        End If
    End Sub

    Public Sub New()
        InitializeComponent()
        ' This must follow InitializeComponent, which creates txtValor.
        Me.txtOriginal = txtValor
    End Sub
End Class
