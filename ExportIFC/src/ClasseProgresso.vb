''' <summary>
''' Wraps a progress-bar user control so long work can report a percentage with process and
''' sub-process text, and carries a cancel flag that CancelarAtividade sets and nothing here clears.
''' Above 50 percent the percentage label turns white, and otherwise it is black. Above 85 the bar
''' becomes indeterminate and the two texts are replaced by a generic wait message. ReportProgress
''' writes straight to WPF controls, so it must run on the control's UI thread.
''' </summary>
Public Class ClasseProgresso
    Private Controle As UserControlProgressBar
    Public Property ProcessoCancelado As Boolean
    Sub New(ControleProgresso As UserControlProgressBar)
        Me.Controle = ControleProgresso
    End Sub

    Public Sub CancelarAtividade()
        Me.ProcessoCancelado = True
    End Sub

    Public Sub ReportProgress(Progresso As Integer, Processo As String, SubProcesso As String)
        Controle.txtProcess.Text = Processo
        Controle.txtSubProcess.Text = SubProcesso
        If Progresso > 50 Then Controle.txtPercBarra.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.White) Else Controle.txtPercBarra.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Black)
        If Progresso > 50 Then Controle.txtPercBarra.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.White)
        If Progresso > 85 Then
            Controle.BarraProgresso.IsIndeterminate = True
            Controle.txtProcess.Text = "Few minutes left"
            Controle.txtSubProcess.Text = "Please wait"
        Else
            Controle.BarraProgresso.IsIndeterminate = False
        End If
        Controle.txtPercBarra.Text = $"{Progresso}%"
        Controle.BarraProgresso.Value = Progresso
    End Sub
End Class
