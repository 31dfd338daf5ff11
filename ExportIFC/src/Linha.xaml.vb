' A WPF row control that pairs a name label with a value entered as free text, picked from a list,
' or left as a label only. Setting the value or typing keeps a hint box behind the text box
' visible only while the value is empty. Setting the row type switches which inputs show. Mouse
' handlers on the hint box hide it while it is pressed.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class Linha

    Public Enum TipoLinhaEnum
        Texto = 0
        Combo = 1
        Lable = 2
    End Enum

    Dim _valorlinha As String
    Public Property ValorLinha() As String
        Get
            Return _valorlinha
        End Get
        Set(ByVal value As String)
            _valorlinha = value
            ' In VB an empty string and Nothing both compare equal to "", so a null value also
            ' shows the hint.
            If _valorlinha = "" Then
                TxtValorBack.Visibility = Visibility.Visible
            Else
                TxtValorBack.Visibility = Visibility.Collapsed
            End If
        End Set
    End Property

    Dim _Nome As String
    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal value As String)
            _Nome = value
            LblNome.Text = value
        End Set
    End Property

    Dim _tipolinha As TipoLinhaEnum
    Public Property TipoLinha() As TipoLinhaEnum
        Get
            Return _tipolinha
        End Get
        Set(ByVal value As TipoLinhaEnum)
            _tipolinha = value

            Select Case _tipolinha
                Case TipoLinhaEnum.Combo
                    CmbValor.Visibility = Visibility.Visible
                    TxtValor.Visibility = Visibility.Collapsed
                    ' Combo rows hide the hint box directly rather than through the value setter.
                    TxtValorBack.Visibility = Visibility.Collapsed
                Case TipoLinhaEnum.Texto
                    ' Also undoes Combo: the list hides and the hint box follows the value again.
                    CmbValor.Visibility = Visibility.Collapsed
                    TxtValor.Visibility = Visibility.Visible
                    ValorLinha = _valorlinha
                ' Only the text box is hidden, so the list and the hint box keep whatever
                ' visibility they had before.
                Case TipoLinhaEnum.Lable
                    TxtValor.Visibility = Visibility.Collapsed
            End Select
        End Set
    End Property

    Dim ListaCombo As List(Of String)
    Public Property LstCombo() As List(Of String)
        Get
            ' Filled in XAML by collection syntax, which reads the list before adding to it.
            If ListaCombo Is Nothing Then LstCombo = New List(Of String)
            Return ListaCombo
        End Get
        Set(ByVal value As List(Of String))
            ListaCombo = value
            CmbValor.ItemsSource = ListaCombo
        End Set
    End Property

    Private Sub TxtValor_TextChanged(sender As Object, e As TextChangedEventArgs)
        ValorLinha = TxtValor.Text
    End Sub

    Private Sub TxtValorBack_MouseDown(sender As Object, e As MouseButtonEventArgs)
        ' Hidden keeps the box's layout space, unlike the Collapsed used by the value setter.
        TxtValorBack.Visibility = Visibility.Hidden
    End Sub

    Private Sub TxtValorBack_MouseUp(sender As Object, e As MouseButtonEventArgs)
        ' On release the hint comes back only if nothing has been typed.
        If TxtValor.Text = "" Then
            TxtValorBack.Visibility = Visibility.Visible
        Else
            TxtValorBack.Visibility = Visibility.Hidden
        End If

    End Sub

    Private Sub TxtValor_KeyDown(sender As Object, e As KeyEventArgs)
        ' Marking Tab as handled stops the bubbling KeyDown here, so outer handlers see it as
        ' already processed.
        If e.Key = Key.Tab Then
            e.Handled = True
        End If
    End Sub

End Class
