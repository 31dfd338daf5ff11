Imports Inventor

Partial Module ModuloRibbonCustom
    ''' <summary>
    ''' The button definitions are made once and kept: a ribbon reset puts the same buttons back.
    ''' </summary>
    Private Sub criarBotoes()
        If btn_Execute IsNot Nothing Then Exit Sub
        btn_Execute = controlDefs.AddButtonDefinition("Execute", "ExportIFC_Execute", CommandTypesEnum.kNonShapeEditCmdType, AddInClientID())
        btn_Info = controlDefs.AddButtonDefinition("Info", "ExportIFC_Info", CommandTypesEnum.kNonShapeEditCmdType, AddInClientID())
        btn_Register = controlDefs.AddButtonDefinition("Register", "ExportIFC_Register", CommandTypesEnum.kNonShapeEditCmdType, AddInClientID())
    End Sub
End Module
