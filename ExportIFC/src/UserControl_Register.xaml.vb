Imports System.Windows.Controls
Imports ExportIFC_Server

Public Class UserControl_Register
    ''' <summary>
    ''' The hosting window, which is closed after a successful registration.
    ''' </summary>
    Dim Formulario As Windows.Window
    Public Sub New(Form As Windows.Window, ByVal InfoUser As Class_LicencaSP)
        InitializeComponent()
        Formulario = Form
        Try
            ' The user license record becomes the binding source for the XAML fields.
            Me.DataContext = InfoUser
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Erro")
        End Try
    End Sub
    Private Sub ImgGALRIVO_MouseDown(sender As Object, e As Windows.Input.MouseButtonEventArgs)
        Process.Start("http://www.northwind.example/home")
    End Sub
    Private Sub btnOk_Click(sender As Object, e As Windows.RoutedEventArgs)
        ' All three fields must be non-empty. "And" evaluates every comparison, with no
        ' short-circuit.
        If txtNomeEmpresa.Text <> "" And txtIDEmpresa.Text <> "" And txtEmail.Text <> "" Then
            Dim ValidEmail As Boolean
            ValidEmail = ValidarEmail(txtEmail.Text)
            If ValidEmail <> True Then
                MsgBox("Invalid e-mail!", MsgBoxStyle.Critical, "Export IFC")
            Else
                ' The button stays disabled while the server is queried. Each failure branch below
                ' re-enables it; success closes the window instead.
                btnOk.IsEnabled = False
                Dim ServerIfc As New Servicos
                Dim User As Class_LicencaSP = ServerIfc.ColetaUsuarioAsync
                Dim Empresa As Class_LicencaMP = ServerIfc.ColetarEmpresaAsync(txtNomeEmpresa.Text)
                If Empresa IsNot Nothing Then
                    ' The company name finds the record, and the typed ID must match that record's
                    ' ID as the access key. A mismatch stops the registration before the user is
                    ' added.
                    If Empresa.ID <> txtIDEmpresa.Text Then
                        MsgBox("Access key not supported", MsgBoxStyle.Critical, "Export IFC")
                        btnOk.IsEnabled = True
                    Else
                        Dim UsuarioAddAtivado As Boolean
                        ' Links the current user to the found company under the typed e-mail. The
                        ' Boolean result decides between closing the window and allowing a retry.
                        UsuarioAddAtivado = ServerIfc.AdicionarEmpresaUsuario(User, Empresa, txtEmail.Text)
                        If UsuarioAddAtivado = True Then
                            MsgBox("User registered successfully!", MsgBoxStyle.Information, "Export IFC")
                            Formulario.Close()
                        Else
                            MsgBox("Error registering user!", MsgBoxStyle.Critical, "Export IFC")
                            btnOk.IsEnabled = True
                        End If
                    End If
                Else
                    MsgBox("Company not found!", MsgBoxStyle.Critical, "Export IFC")
                    btnOk.IsEnabled = True
                End If
            End If
        Else
            MsgBox("Fill in all the fields!", MsgBoxStyle.Exclamation, "Export IFC")
            btnOk.IsEnabled = True
        End If
    End Sub
    ''' <summary>
    ''' Checks 1 to 6 form one ElseIf chain, so only the first failing check applies. Checks 7 and 8
    ''' run only if the address is still valid at that point.
    ''' </summary>
    Function ValidarEmail(ByVal Email As String) As Boolean
        Dim i As Byte
        Dim Contador As Byte
        ValidarEmail = True
        'Verificação 1: tamanho mínimo
        If Len(Email) < 5 Then
            ValidarEmail = False
        'Verificação 2: Começo do email - @ ou . 
        ElseIf InStr(Email, "@") = 1 Or InStr(Email, ".") = 1 Then
            ValidarEmail = False
        'Verificação 3: Fim do email - @ ou . 
        ElseIf InStr(Email, "@") = Len(Email) Or InStr(Email, ".") = Len(Email) Then
            ValidarEmail = False
        'Verificação 4: Determina a existência de pelo menos um ponto
        ElseIf InStr(Email, ".") = 0 Then
            ValidarEmail = False
        'Verificação 5: Caracteres repetidos em sequência
        ElseIf InStr(Email, "..") > 0 Then
            ValidarEmail = False
        Else
            'Verificação 6 : e-mail só pode ter uma @ 
            Contador = 0
            For i = 1 To Len(Email)
                If Mid(Email, i, 1) = "@" Then
                    Contador = Contador + 1
                End If
            Next
            If Contador <> 1 Then
                ValidarEmail = False
            End If
        End If
        'Verificação 7: Não pode ter mais de dois pontos depois do @
        If ValidarEmail = True Then
            Contador = 0
            For i = InStr(Email, "@") To Len(Email)
                If Mid(Email, i, 1) = "." Then
                    Contador = Contador + 1
                End If
            Next
            If Contador > 2 Then
                ValidarEmail = False
            End If
        End If
        'Verificação 8: Restringir os caracteres do e-mail
        If ValidarEmail Then
            Dim Letra As String
            For i = 1 To Len(Email)
                Letra = Mid(Email, i, 1)
                'Apenas os caracteres abaixo podem ser utilizados no e-mail.
                If (LCase(Letra) Like "[a-z]" Or _
                     Letra = "@" Or _
                     Letra = "." Or _
                     Letra = "-" Or _
                     Letra = "_" Or _
                     IsNumeric(Letra)) = False Then
                    ValidarEmail = False
                    Exit For
                End If
            Next
        End If
    End Function
End Class
