' Builds a list of custom properties as PropriedadeCustom rows in lst_PropriedadesCustom. It keeps
' geral_listaPropCustom holding the lowercase name of each row, which lets txt_Prop_TextChanged
' block duplicate names. The add button and the load dialog both create rows through addLinha. The
' delete handler and the clear button take rows out and keep the name list in step. Saving writes
' each row to a text file as one line of "name|type".
Imports System.IO
Imports System.Windows.Forms

Public Class PainelCustom

    Dim _categoria As String

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        Try
            ' Each new panel starts the name list empty, so names from an earlier panel no longer
            ' block the add button.
            geral_listaPropCustom = New List(Of String)
        Catch ex As Exception

        End Try

    End Sub

    Private Sub btn_Add_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btn_Add.Click
        If txt_Prop.Text = "" Then Exit Sub
        lst_PropriedadesCustom.Visibility = Windows.Visibility.Visible
        ' The combo index is used as a position in the enum's value array, so the combo items must
        ' follow the enum's declaration order. An index of -1, with nothing selected, would throw
        ' here.
        Dim f As tiposUnidadesEnum = [Enum].GetValues(GetType(tiposUnidadesEnum))(cmb_TipoProp.SelectedIndex)
        addLinha(txt_Prop.Text, f.ToString)
        txt_Prop.Text = ""
        ' Clearing the text fires txt_Prop_TextChanged, which enables the button again. This line
        ' runs after it, so the button ends up disabled until the user types.
        btn_Add.IsEnabled = False
    End Sub

    Private Sub btn_Save_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btn_Save.Click

        Dim saveFileDialog1 As New SaveFileDialog()

        saveFileDialog1.Filter = "txt files (*.txt)|*.txt"
        saveFileDialog1.FilterIndex = 2
        saveFileDialog1.RestoreDirectory = True

        If saveFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Try
                ' Passing False overwrites any existing file instead of appending to it.
                Dim output = New StreamWriter(saveFileDialog1.FileName, False, System.Text.Encoding.GetEncoding("ISO-8859-1"))
                For Each linha As PropriedadeCustom In lst_PropriedadesCustom.Children
                    ' A row named "Peso" with type Texto is written as "Peso|Texto" followed by a
                    ' line break.
                    output.Write(String.Format("{0}|{1}{2}", linha.NomePropriedade, linha.tipoPropriedade, vbNewLine))
                Next
                output.Close()
                MsgBox("Saved successfully!", vbInformation + vbOKOnly, My.Settings.nomeAplicacao)
            Catch Ex As Exception
                MsgBox(Ex.Message, vbCritical + vbOKOnly, My.Settings.nomeAplicacao)
            End Try
        End If
    End Sub

    Private Sub btn_CarregarLista_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btn_CarregarLista.Click

        Dim W As New ClassWindow
        Dim PropCustom = New WindowPropCustom(W.Win)
        W.Win.Content = PropCustom
        ' ShowDialog blocks until the window closes. After that, every current row is replaced by
        ' ListaCustom, whatever way the window was closed, and each loaded name gets type Texto.
        W.Win.ShowDialog()
        lst_PropriedadesCustom.Children.Clear()
        geral_listaPropCustom.Clear()
        For Each propCustomer In PropCustom.ListaCustom
            addLinha(propCustomer, "Texto")
        Next
    End Sub

    ''' <summary>
    ''' Only the Linha layout is used here, with a fixed category. The type name is parsed
    ''' case-insensitively and an unknown name throws. No duplicate check is done here; the add
    ''' button relies on txt_Prop_TextChanged for that.
    ''' </summary>
    Public Sub addLinha(nomeProp As String, tipoProp As String)
        bordaPropriedades.Visibility = Windows.Visibility.Visible
        Dim Prop_Linha As New PropriedadeCustom() With {.TipoControle = PropriedadeCustom.tipo.Linha, .NomePropriedade = nomeProp, .Categoria = "Inventor User Defined Properties", .tipoPropriedade = [Enum].Parse(GetType(tiposUnidadesEnum), tipoProp, True)}
        AddHandler Prop_Linha.btnDelete.Click, AddressOf removerLinha
        geral_listaPropCustom.Add(nomeProp.ToLower)
        lst_PropriedadesCustom.Children.Add(Prop_Linha)
    End Sub

    Private Sub removerLinha(sender As Object, e As Windows.RoutedEventArgs)
        ' The sender is the row's delete button. Its parent's parent is taken as the row, so the
        ' button must sit exactly two levels below the PropriedadeCustom.
        Dim linhaProp As PropriedadeCustom = sender.parent.parent
        lst_PropriedadesCustom.Children.Remove(linhaProp)
        ' Its name leaves the list too, so it can be added again.
        geral_listaPropCustom.Remove(linhaProp.NomePropriedade.ToLower)
    End Sub

    Private Sub txt_Prop_TextChanged(sender As Object, e As Windows.Controls.TextChangedEventArgs) Handles txt_Prop.TextChanged
        ' The comparison ignores case. If "peso" is already listed, typing "Peso" disables the add
        ' button.
        If geral_listaPropCustom.Contains(txt_Prop.Text.ToLower) Then
            btn_Add.IsEnabled = False
        Else
            btn_Add.IsEnabled = True
        End If
    End Sub

    Private Sub BtnClear_Click(sender As Object, e As Windows.RoutedEventArgs) Handles BtnClear.Click
        lst_PropriedadesCustom.Children.Clear()
        geral_listaPropCustom.Clear()
        ' addLinha makes the border visible again on the next add.
        bordaPropriedades.Visibility = Windows.Visibility.Hidden
    End Sub

End Class
