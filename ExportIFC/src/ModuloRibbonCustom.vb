Imports System.Diagnostics
Imports System.Windows
Imports Inventor
Imports ExportIFC_Server
Partial Module ModuloRibbonCustom
    ''' <summary>
    ''' This is initialised when the module is first touched, so g_inventorApplication must already
    ''' be set before any member of this module runs.
    ''' </summary>
    Private controlDefs As ControlDefinitions = g_inventorApplication.CommandManager.ControlDefinitions
    ''' <summary>
    ''' WithEvents is what lets the Handles clauses below attach to these buttons. A handler fires
    ''' only after a ButtonDefinition has been assigned to its field.
    ''' </summary>
    Private WithEvents btn_Execute As ButtonDefinition
    Private WithEvents btn_Register As ButtonDefinition
    Private WithEvents btn_Info As ButtonDefinition
    ''' <summary>
    ''' Holds the host's display version. It is set once in CreateRibbonCustom and passed to every
    ''' Class_Server built by the button handlers.
    ''' </summary>
    Private InfoInvApp As InventorApp

    ''' <summary>
    ''' The order matters: InfoInvApp is filled before the buttons exist, and the buttons are
    ''' created before Ribbon_AssemblyDoc adds them to the panel. Any failure is reported in a
    ''' message box and then swallowed, so the add-in keeps loading without its ribbon.
    ''' </summary>
    Public Sub CreateRibbonCustom()
        Try
            InfoInvApp = New InventorApp With {.Versao = g_inventorApplication.SoftwareVersion.DisplayName}
            criarBotoes()
            Ribbon_AssemblyDoc()
        Catch ex As Exception
            MsgBox(String.Format("Error on create Ribbon: {0}", ex.Message), MsgBoxStyle.Critical, "Export IFC")
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Info and Register follow the same pattern. Each opens a modal, fixed-size, centred window
    ''' whose content receives that window (so it can close itself) and the active user fetched
    ''' through a fresh Class_Server.
    ''' </summary>
    Private Sub action_Info(ByVal Context As Inventor.NameValueMap) Handles btn_Info.OnExecute
        Dim ClassServerExport As New Class_Server(VersaoApp, InfoInvApp)
        Dim WindowReg As New Windows.Window
        WindowReg.Content = New UserControl_SobreNos(WindowReg, ClassServerExport.UsuarioAtivo)
        WindowReg.SizeToContent = SizeToContent.WidthAndHeight
        WindowReg.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        WindowReg.ResizeMode = Windows.ResizeMode.NoResize
        WindowReg.Title = "Northwind Labs (Export IFC)"
        WindowReg.ShowDialog()
    End Sub
    Private Sub action_Register(ByVal Context As Inventor.NameValueMap) Handles btn_Register.OnExecute
        Dim ClassServerExport As New Class_Server(VersaoApp, InfoInvApp)
        Dim WindowReg As New Windows.Window
        WindowReg.Content = New UserControl_Register(WindowReg, ClassServerExport.UsuarioAtivo)
        WindowReg.SizeToContent = SizeToContent.WidthAndHeight
        WindowReg.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        WindowReg.ResizeMode = Windows.ResizeMode.NoResize
        WindowReg.Title = "Northwind Labs (Export IFC)"
        WindowReg.ShowDialog()
    End Sub
    ''' <summary>
    ''' Each click builds a new Class_Server, so license and version data are fetched again every
    ''' time.
    ''' </summary>
    Private Sub action_Execute(ByVal Context As Inventor.NameValueMap) Handles btn_Execute.OnExecute
        Dim ClassServerExport As New Class_Server(VersaoApp, InfoInvApp)
        Dim Version As String = ClassServerExport.Info.Versao
        ' Encodes the server's version exactly as HasUpdate encodes the local one. For example,
        ' "2.2.3" becomes "22" & "0.3" = "220.3", which is implicitly converted to Double.
        ' HasUpdate then reports whether this number exceeds the local one.
        Dim VersionDec As Double = String.Format("{0}{1}{2}", Version.Split(".")(0), Version.Split(".")(1), DecimalBuild(Version.Split(".")(2)))
        Dim temAtualizacao As Boolean
        temAtualizacao = ModuloFuncoes.HasUpdate(VersionDec)
        ' All three license types follow the same path and differ only in the prompt wording. If
        ' the license is expired, the user is offered the request page. Otherwise an active
        ' license opens MainForm on the active edit document with the update flag, and an inactive
        ' one shows a warning. Any other TipoLicenca value does nothing.
        Select Case ClassServerExport.UsuarioAtivo.TipoLicenca
            Case TipoLicencaEnum.Trial
                ' Expiry is strict: a DataExpira equal to the current moment still counts as
                ' valid.
                If Now > ClassServerExport.UsuarioAtivo.DataExpira Then
                    Dim Result = MsgBox(String.Format("Dear user: {0}{1}{2}Your experience with the tool has come to an end! I would like to purchase the full version?", Environment.UserName, vbCrLf, vbCrLf), MsgBoxStyle.YesNo + MsgBoxStyle.Critical, "Export IFC")
                    If Result = MsgBoxResult.Yes Then
                        Process.Start("http://www.northwind.example/solicitaraplicacao")
                    End If
                Else
                    If ClassServerExport.UsuarioAtivo.LicencaAtiva = True Then
                        Dim WindowExe As New ClassWindow
                        WindowExe.Win.Content = New MainForm(g_inventorApplication.ActiveEditDocument, WindowExe.Win, temAtualizacao)
                        WindowExe.Win.ShowDialog()
                    Else
                        MsgBox("Your license is deactivated, contact Northwind Labs", MsgBoxStyle.Exclamation, "Export IFC")
                    End If
                End If
            Case TipoLicencaEnum.Company
                If Now > ClassServerExport.UsuarioAtivo.DataExpira Then
                    Dim Result = MsgBox(String.Format("Dear user: {0}{1}{2}Your experience with the tool has come to an end! Would you like to renew your license??", Environment.UserName, vbCrLf, vbCrLf), MsgBoxStyle.YesNo + MsgBoxStyle.Critical, "Export IFC")
                    If Result = MsgBoxResult.Yes Then
                        Process.Start("http://www.northwind.example/solicitaraplicacao")
                    End If
                Else
                    If ClassServerExport.UsuarioAtivo.LicencaAtiva = True Then
                        Dim WindowExe As New ClassWindow
                        WindowExe.Win.Content = New MainForm(g_inventorApplication.ActiveEditDocument, WindowExe.Win, temAtualizacao)
                        WindowExe.Win.ShowDialog()
                    Else
                        MsgBox("Your license is deactivated, contact Northwind Labs", MsgBoxStyle.Exclamation, "Export IFC")
                    End If
                End If
            Case TipoLicencaEnum.Standalone
                If Now > ClassServerExport.UsuarioAtivo.DataExpira Then
                    Dim Result = MsgBox(String.Format("Dear user: {0}{1}{2}Your experience with the tool has come to an end! Would you like to renew your license??", Environment.UserName, vbCrLf, vbCrLf), MsgBoxStyle.YesNo + MsgBoxStyle.Critical, "Export IFC")
                    If Result = MsgBoxResult.Yes Then
                        Process.Start("http://www.northwind.example/solicitaraplicacao")
                    End If
                Else
                    If ClassServerExport.UsuarioAtivo.LicencaAtiva = True Then
                        Dim WindowExe As New ClassWindow
                        WindowExe.Win.Content = New MainForm(g_inventorApplication.ActiveEditDocument, WindowExe.Win, temAtualizacao)
                        WindowExe.Win.ShowDialog()
                    Else
                        MsgBox("Your license is deactivated, contact Northwind Labs", MsgBoxStyle.Exclamation, "Export IFC")
                    End If
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Returns Nothing when Inventor is not using the ribbon interface, and throws if the named
    ''' ribbon does not exist. A matching tab is reused; otherwise a new one is added.
    ''' </summary>
    Private Function GetSetRibbonTab(ribbonName As String, tabDisplayName As String, tabId As String) As RibbonTab
        Dim invUIMgr As UserInterfaceManager = g_inventorApplication.UserInterfaceManager
        GetSetRibbonTab = Nothing
        If invUIMgr.InterfaceStyle = InterfaceStyleEnum.kRibbonInterface Then
            Dim rbn As Ribbon = invUIMgr.Ribbons(ribbonName)
            If rbn Is Nothing Then Throw New Exception(String.Format("A ribbon '{0}' não existe.", ribbonName))
            ' When no tabId is given, one is derived from the names with spaces replaced. For
            ' example, ("Assembly", "Northwind") gives "idTab_Assembly_Northwind".
            Dim thisTabId As String = If(String.IsNullOrEmpty(tabId), String.Format("idTab_{0}_{1}", ribbonName, tabDisplayName.Replace(" "c, "_")), tabId)
            For Each rbnTab As RibbonTab In rbn.RibbonTabs
                ' A tab matches on either its internal name or its display name, so an existing
                ' tab labelled "Northwind" is reused even if its id differs.
                If (rbnTab.InternalName = thisTabId) OrElse (rbnTab.DisplayName = tabDisplayName) Then Return rbnTab
            Next
            ' A newly created tab gets a fresh random GUID as its client id.
            Dim newRbnTab As RibbonTab = rbn.RibbonTabs.Add(tabDisplayName, thisTabId, System.Guid.NewGuid.ToString, "", False, False)
            GetSetRibbonTab = newRbnTab
        End If
    End Function

    Private Sub Ribbon_AssemblyDoc()
        Dim myTab As RibbonTab = GetSetRibbonTab("Assembly", "Northwind", Nothing)
        Dim myPanel As RibbonPanel = Nothing
        ' Looks for an existing "Export IFC" panel by internal or display name. If none is found,
        ' it creates one owned by this add-in's client id.
        For Each thisPanel As RibbonPanel In myTab.RibbonPanels
            If (thisPanel.InternalName = "Export IFC") OrElse (thisPanel.DisplayName = "Export IFC") Then
                myPanel = thisPanel
                Exit For
            End If
        Next

        If (myPanel Is Nothing) Then
            myPanel = myTab.RibbonPanels.Add("Export IFC", "Export IFC", AddInClientID())
        End If
        ' Buttons are added in the order Execute, Info, Register, each with a large icon and its
        ' text shown.
        myPanel.CommandControls.AddButton(btn_Execute, True, True)
        myPanel.CommandControls.AddButton(btn_Info, True, True)
        myPanel.CommandControls.AddButton(btn_Register, True, True)
    End Sub
End Module
