' A single custom-property control that lays out as either a property row or a title row. The
' property setters push values into the name box and type combo. The change handlers copy the
' user's edits back into the fields, so the getters return what is currently shown.
Imports System.Windows.Controls

Public Class PropriedadeCustom

    Enum tipo
        Linha
        Titulo
    End Enum

    Dim _categoria As String
    Dim _nomePropriedade As String
    Dim _tipoPropriedade As tiposUnidadesEnum
    Dim _TipoControle As tipo

    Property Categoria As String
        Get
            Return _categoria
        End Get
        Set(value As String)
            _categoria = value
        End Set
    End Property

    Property NomePropriedade As String
        Get
            Return _nomePropriedade
        End Get
        Set(value As String)
            _nomePropriedade = value
            txt_NomePropriedade.Text = value
        End Set
    End Property

    Property tipoPropriedade As tiposUnidadesEnum
        Get
            Return _tipoPropriedade
        End Get
        Set(value As tiposUnidadesEnum)
            _tipoPropriedade = value
            ' Parsing the value's own name gives back the same value. Its numeric value becomes
            ' the combo index, which matches the position used in the selection handler only if
            ' the enum values run 0, 1, 2 in order.
            Dim i As tiposUnidadesEnum = DirectCast([Enum].Parse(GetType(tiposUnidadesEnum), value.ToString, True), tiposUnidadesEnum)
            cmb_TipoPropriedade.SelectedIndex = i
        End Set
    End Property

    Property TipoControle As tipo
        Get
            Return _TipoControle
        End Get
        Set(value As tipo)
            _TipoControle = value
            ' Each case collapses the grid row of the other layout. Nothing restores a collapsed
            ' row, so the type should be set once.
            Select Case value
                Case tipo.Linha
                    linhaTitulo.Height = New Windows.GridLength(0)
                Case tipo.Titulo
                    linhaPropriedade.Height = New Windows.GridLength(0)
            End Select
        End Set
    End Property

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()
    End Sub

    Private Sub txt_NomePropriedade_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txt_NomePropriedade.TextChanged
        ' This keeps NomePropriedade, which is read for saving and deleting, equal to the edited
        ' text.
        _nomePropriedade = txt_NomePropriedade.Text()
    End Sub

    Private Sub txt_TipoPropriedade_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmb_TipoPropriedade.SelectionChanged
        ' An index of -1 would throw here. Setting the index from tipoPropriedade also fires this
        ' handler, which writes back the same value.
        Dim i As tiposUnidadesEnum = [Enum].GetValues(GetType(tiposUnidadesEnum))(cmb_TipoPropriedade.SelectedIndex)
        _tipoPropriedade = DirectCast([Enum].Parse(GetType(tiposUnidadesEnum), i.ToString, True), tiposUnidadesEnum)
    End Sub

End Class
