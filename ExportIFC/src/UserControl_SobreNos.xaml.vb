Imports System.Windows.Controls
Imports System.Windows.Forms
Imports System.Windows

Public Class UserControl_SobreNos

    Dim Formulario As Window
    Sub New(ByVal Form As Window, ByVal InfoUser As ExportIFC_Server.Class_LicencaSP)

        ' O método InitializeComponent é chamado por chamadas ao Designer do Visual Studio.
        InitializeComponent()

        ' Coloque qualquer inicialização após a chamada InitializeComponent().
        Formulario = Form

        Try
            ' The licence object becomes the data context for this control.
            Me.DataContext = InfoUser

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Erro")

        End Try

    End Sub

    Private Sub ImgCopyUser_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles imgCopyUser.MouseDown
        ' Copies the text currently displayed, not a value read from InfoUser.
        My.Computer.Clipboard.SetText(txt_Usuario.Text)
    End Sub

    Private Sub ImgGALRIVO_MouseDown(sender As Object, e As Input.MouseButtonEventArgs)
        ' Wired from the XAML MouseDown attribute instead of Handles. Opens the address with its
        ' shell association.
        Process.Start("http://www.sysanix.example/home")
    End Sub
End Class
